/*
 * Base view model for a notification detail screen. OnNavigation unpacks a
 * notification-and-details payload into bindable properties. It then fills the detail message and
 * exception text, unless a subclass's HandleNotificationType override reports the notification as
 * handled.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Common.Services.Notifications;

using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.ViewModels;

public abstract partial class BaseNotificationDetailViewModel
    : BaseCommunicationViewModel
{
    #region Observed Properties

    [ObservableProperty]
    private Notification? _Notification;

    [ObservableProperty]
    private NotificationDetails? _NotificationDetails;

    [ObservableProperty]
    private string _NotificationDetailMessage = string.Empty;

    [ObservableProperty]
    private bool _HasExceptionDetails;

    [ObservableProperty]
    private string _ExceptionDetails = string.Empty;


    #endregion

    #region Constructors

    protected
        BaseNotificationDetailViewModel(
            ICommunicationService communicationService)
        : base(communicationService)
    {
    }

    #endregion

    #region Base Class Overrides

    public override string ViewModelTitle 
        => "Notification details";

    /// <summary>
    /// Being async void, this method returns to the navigation caller at the first incomplete
    /// await, so the message properties may be set after navigation has returned.
    /// </summary>
    public async override void OnNavigation(object? payload)
    {
        // Any other payload, including null, leaves every property unchanged. The positional
        // pattern deconstructs a matching payload into its notification and details.
        if(payload is not NotificationAndDetails (var notification, var details))
            return;

        Notification = notification;
        NotificationDetails = details;
        await 
            SetPropertiesAfterNavigation(
                notification,
                details);
    }

    #endregion

    #region Private Functions

    private async Task 
        SetPropertiesAfterNavigation(
            Notification 
                notification,
            NotificationDetails
                details)
    {
        // A true result skips the assignments below, so the message and exception properties keep
        // whatever the override or an earlier navigation left in them.
        if(await HandleNotificationType(notification, details))
            return;

        NotificationDetailMessage = details.DetailMessage;

        // HasExceptionDetails is set here on each navigation, so it does not keep its value
        // from an earlier navigation.
        if(details is ExceptionNotificationDetails exceptionDetails)
        {
            HasExceptionDetails = true;
            ExceptionDetails = exceptionDetails.Exception.ToString();
        }
        else
        {
            HasExceptionDetails = false;
            ExceptionDetails = string.Empty;
        }
    }

    #endregion

    #region Protected Virtual Functions

    /// <summary>
    /// The default reports the notification as not handled. An override that returns true takes
    /// over filling the remaining properties.
    /// </summary>
    protected virtual async Task<bool>
        HandleNotificationType(
            Notification
                notification,
            NotificationDetails
                details)
    {
        await Task.CompletedTask;
        return false;
    }

    #endregion
}
