namespace SiMon_Common.Services.Notifications;

/// <summary>
/// Represents a <see cref="QuestionNotification"/> with buttons: positive (Confirm) and Cancel.
/// </summary>
public class ConfirmCancelNotification : QuestionNotification
{
    /// <summary>
    /// Initializes a new instance of the <see cref="ConfirmCancelNotification"/> class.
    /// </summary>
    public ConfirmCancelNotification()
    {
        PositiveOptionText = "Confirm";
        // Only positive and Cancel are offered; NegativeOptionText keeps its empty default.
        HasNegativeOption = false;
    }
}
