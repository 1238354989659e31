/*
 * The WPF activity log: an observable list of entries, a view over it, and two ways to add an
 * entry. Priority defaults to Low, and refreshView can skip refreshing the view.
 */
using SiMon_Classes;
using System.Collections.ObjectModel;
using System.ComponentModel;

namespace PelroVan.WPF.Interfaces.Services
{
    public interface IActivityLogServiceWpf
    {
        public ICollectionView ActivityLogView { get; }
        public ObservableCollection<clsDateString> ActivityLogItems { get; }

        public void AddToActivityLog(string activityMessage, MessagePriority priority = MessagePriority.Low, bool refreshView = true);

        public void AddToActivityLog(clsDateString activityItem, bool refreshView = true);
    }
}
