using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using System.Diagnostics.CodeAnalysis;

namespace SiMon_Common.Services.Notifications;

/// <summary>
/// Represents a notification that allows the user to make a decision, either by clicking on any of the configured options
/// or by waiting for the notification to be hidden automatically after it's shown to the user.
/// Use the ResultSelected event to get notified when a decision has been made.
/// </summary>
/// <remarks>
/// <see cref="Notification.CanBeHiddenBySelecting"/> is set to false and can not be modified.
/// </remarks>
public partial class QuestionNotification : Notification
{
    /// <summary>
    /// Occurs when the user has made a decision.
    /// </summary>
    public event EventHandler<QuestionNotificationResult>? ResultSelected;
    
    /// <summary>
    /// Gets the command that can be used to set the result of a notification automatically.
    /// </summary>
    public IRelayCommand SetResultCommand => new RelayCommand<QuestionNotificationResult>(SetResult);
    
    [ObservableProperty] private bool _ResultHasBeenSet;
    [ObservableProperty] private bool _HasNegativeOption;
    [ObservableProperty] private string _PositiveOptionText = string.Empty;
    [ObservableProperty] private string _NegativeOptionText = string.Empty;
    [ObservableProperty] private string _CancelOptionText = "Cancel";
    /// <summary>
    /// Stays Cancel unless SetResult runs, so a notification hidden without a choice reports
    /// Cancel.
    /// </summary>
    [ObservableProperty] private QuestionNotificationResult _Result = QuestionNotificationResult.Cancel;

    /// <summary>
    /// Initializes a new instance of the <see cref="QuestionNotification"/> class.
    /// </summary>
    public QuestionNotification()
    {
        // Questions opt out of hiding by selection, so a click on the body doesn't dismiss them
        // before an option is chosen.
        CanBeHiddenBySelecting = false;
    }

    /// <summary>
    /// Result and the flag are set before the event is raised, so handlers already see the chosen
    /// value when they run.
    /// </summary>
    private void SetResult(QuestionNotificationResult result)
    {
        Result = result;
        ResultHasBeenSet = true;
        
        ResultSelected?.Invoke(this, result);
    }
}
