using SiMon_Classes;
using System.Collections.ObjectModel;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Holds the activity log entries. Pass refreshView as false while adding many entries in a row.
/// </summary>
public interface IActivityLogService
{
    ObservableCollection<clsDateString> ActivityLogItems { get; }
    void AddToActivityLog(string activityMessage, MessagePriority priority, bool refreshView = true);
    void AddToActivityLog(clsDateString activityItem, bool refreshView = true);
    void AddToActivityLog(string activityMessage, MessagePriority priority, DateTime? timestamp, bool refreshView = true);
}
