using CommunityToolkit.Mvvm.Input;
using SiMon_Common.Enums;

namespace SiMon_Common.Models;

/// <summary>
/// The place of an entry in a menu.
/// </summary>
public enum MenuItemFunction
{
    TopLevelHeader,
    TopLevelItem,
    SubmenuHeader,
    SubmenuItem,
    Divider
}

/// <summary>
/// Anything a menu holds, a divider included.
/// </summary>
public abstract class MenuItemElement
{
    public MenuItemFunction Role { get; protected set; }
}

/// <summary>
/// A menu entry with a text and an icon.
/// </summary>
public abstract class MenuItemData : MenuItemElement
{
    public string DisplayValue { get; set; } = string.Empty;
    public MenuIconKind Icon { get; set; }
}

/// <summary>
/// A menu entry that runs a command.
/// </summary>
public abstract class MenuItemCommand : MenuItemData
{
    public IRelayCommand? Command { get; set; }
    public object? CommandParameter { get; set; }
    public string ShortcutDescription { get; set; } = string.Empty;
}
