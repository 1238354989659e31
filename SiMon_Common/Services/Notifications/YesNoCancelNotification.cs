namespace SiMon_Common.Services.Notifications;

/// <summary>
/// Represents a <see cref="QuestionNotification"/> with buttons: positive (Yes), negative (No) and Cancel.
/// </summary>
public class YesNoCancelNotification : QuestionNotification
{
    /// <summary>
    /// Initializes a new instance of the <see cref="YesNoCancelNotification"/> class.
    /// </summary>
    public YesNoCancelNotification()
    {
        PositiveOptionText = "Yes";
        NegativeOptionText = "No";
        // The base leaves the negative option off, so it is switched on here for the No button.
        HasNegativeOption = true;
    }
}
