/*
 * The nine items that a MacroGen IO flyout description can show.
 */
namespace PelroVan.WPF.Enums
{
    public enum MacroGenIOFlyoutDescriptionItems
    {
        Placeholder,
        SName,
        Description,
        Position,
        DataType,
        IsPlaceholder,
        IsHidden,
        IsTrigger,
        IsRequired
    }
}
