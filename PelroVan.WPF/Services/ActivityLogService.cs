/*
 * Keeps an observable list of timestamped, prioritized activity messages and a default collection
 * view over it for WPF binding. Both string overloads build a clsDateString, stamped with
 * DateTime.Now when no time is given, and pass it to the item overload, which adds it through the
 * dispatcher service.
 */
using SiMon_Common.Interfaces.Services;
using SiMon_Classes;
using PelroVan.WPF.Interfaces.Services;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows.Data;

namespace PelroVan.WPF.Services;

public class ActivityLogService : IActivityLogServiceWpf, IActivityLogService
{
    private readonly IDispatcherService _DispatcherService;

    public ObservableCollection<clsDateString> ActivityLogItems { get; } = [];

    public ActivityLogService(IDispatcherService dispatcherService)
    {
        _DispatcherService = dispatcherService;
        // GetDefaultView returns the view shared by every binding to this collection, so sorting
        // or filtering set on it applies everywhere.
        ActivityLogView = CollectionViewSource.GetDefaultView(ActivityLogItems);
    }

    public ICollectionView ActivityLogView { get; }

    public void AddToActivityLog(string activityMessage, MessagePriority priority = MessagePriority.Information, bool refreshView = true)
    {
        AddToActivityLog(new clsDateString(activityMessage, DateTime.Now, priority), refreshView);
    }

    public void AddToActivityLog(string activityMessage, MessagePriority priority, DateTime? timestamp, bool refreshView = true)
    {
        if (timestamp == null)
        {
            timestamp = DateTime.Now;
        }

        AddToActivityLog(new clsDateString(activityMessage, timestamp, priority), refreshView);
    }

    public void AddToActivityLog(clsDateString activityItem, bool refreshView = true)
    {
        // Changes to a collection bound in WPF are expected on the UI thread.
        _DispatcherService.Invoke(() =>
        {
            ActivityLogItems.Add(activityItem);

            // With refreshView false, sorting and filtering are reapplied only at a later Refresh.
            if (refreshView)
                ActivityLogView.Refresh();
        });
    }
}
