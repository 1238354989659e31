namespace SiMon_Common.Models;

/// <summary>
/// An entry of a generic selection dialog, shown and filtered by its name.
/// </summary>
public class GenericDialogSelectable
{
    public string Name { get; set; } = string.Empty;
}
