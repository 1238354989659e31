namespace SiMon_Common.Messages.Async;

/// <summary>
/// The answer of a yes/no/cancel dialog; None when no answer was given.
/// </summary>
public enum YesNoCancelDialogResult
{
    None,
    Yes,
    No,
    Cancel
}

/// <summary>
/// The button that has the focus when a yes/no/cancel dialog opens.
/// </summary>
public enum YesNoCancelDialogButtonFocus
{
    Yes,
    No,
    Negative = No,
    FocusOnNo = No
}
