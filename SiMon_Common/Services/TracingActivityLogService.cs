/*
 * Implements the activity log interface. Both message overloads wrap the text, priority and a
 * timestamp in a clsDateString and forward it to the overload that adds items to ActivityLogItems.
 */
using System.Collections.ObjectModel;

using SiMon_Common.Interfaces.Services;

using SiMon_Classes;

namespace SiMon_Common.Services;

public class TracingActivityLogService
	: IActivityLogService
{
	public ObservableCollection<clsDateString> ActivityLogItems => new ObservableCollection<clsDateString>();



	public void AddToActivityLog(string activityMessage, MessagePriority priority = MessagePriority.Normal, bool refreshView = true)
	{
		AddToActivityLog(new clsDateString(activityMessage, System.DateTime.Now, priority), refreshView);
	}

	public void AddToActivityLog(clsDateString activityItem, bool refreshView = true)
	{
		ActivityLogItems.Add(item: activityItem);
	}
	
	/// <summary>
	/// The first overload stamps DateTime.Now, but this one passes the caller's nullable timestamp
	/// through unchanged.
	/// </summary>
	public void AddToActivityLog(string activityMessage, MessagePriority priority, DateTime? timestamp, bool refreshView = true)
	{
		AddToActivityLog(new clsDateString(activityMessage, timestamp, priority), refreshView);
	}
}
