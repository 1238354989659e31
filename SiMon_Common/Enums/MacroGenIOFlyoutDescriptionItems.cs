/*
 * Items a MacroGenIO flyout description can refer to, valued implicitly from 0 with Placeholder
 * first.
 */
namespace SiMon_Common.Enums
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
