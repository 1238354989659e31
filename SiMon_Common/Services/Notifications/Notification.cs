/*
 * Holds one notification's observable state (header, message, timestamp, type and optional
 * details) for data binding. It also turns user actions into events that a host subscribes to: the
 * StartHidingNotification command raises StartHiding, HideNotification raises Hiding, and
 * ShowDetails raises DetailsRequest only once SetDetails has enabled details.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;

using System.Diagnostics.CodeAnalysis;


namespace SiMon_Common.Services.Notifications;

public partial class Notification
	: ObservableObject
{
	public event EventHandler<EventArgs>? StartHiding;
	public event EventHandler<EventArgs>? Hiding;
	public event EventHandler<EventArgs>? DetailsRequest;

	/// <summary>
	/// Each [ObservableProperty] field produces a generated property that raises change
	/// notifications, so code should assign the property rather than the field.
	/// </summary>
	[ObservableProperty]
	private bool _HidingHasStarted;

	[ObservableProperty]
	private bool _IsHidden;

	[ObservableProperty]
	private bool _CanBeHiddenBySelecting = true;


	[ObservableProperty]
	private bool _HasHeader = true;

	[ObservableProperty]
	private string _Header = string.Empty;


	[ObservableProperty]
	private string _Message = string.Empty;


	[ObservableProperty]
	private DateTime _Timestamp = DateTime.Now;


	[ObservableProperty]
	private NotificationType _NotificationType;


	[ObservableProperty]
	private bool _HasDetails;

	[ObservableProperty]
	private string _DetailDescription = "Details";

	[ObservableProperty]
	private NotificationDetails _Details;


	[RelayCommand]
	protected internal void StartHidingNotification()
	{
		StartHiding?.Invoke(this, EventArgs.Empty);
	}


	[RelayCommand]
	protected internal void ShowDetails()
	{
		// Unless SetDetails has set HasDetails, the command returns at once and no DetailsRequest
		// is raised.
		if (!HasDetails) return;

		DetailsRequest?.Invoke(this, EventArgs.Empty);
	}


	protected internal void HideNotification()
	{
		Hiding?.Invoke(this, EventArgs.Empty);
	}


	protected internal void SetNotificationType(NotificationType notificationType)
	{
		NotificationType = notificationType;
	}


	protected internal void SetDetails(
		NotificationDetails details,
		[DisallowNull] string detailDescription = "Details"
	)
	{
		HasDetails = true;
		Details = details;
		DetailDescription = detailDescription;
	}
}
