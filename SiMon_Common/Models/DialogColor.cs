namespace SiMon_Common.Models;

/// <summary>
/// A colour handed to or returned by a colour dialog, in the form of the UI that shows the dialog.
/// </summary>
public class DialogColor(object color)
{
    public object Color { get; } = color;
}
