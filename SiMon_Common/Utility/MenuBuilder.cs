/*
 * Builds menu trees through fluent extension methods. Top-level commands and groups are created
 * first, then commands, nested groups and dividers are appended to a group's SubMenuItems.
 * AddCommand and AddDivider return the same group, so chained calls stay on one level, while
 * AddSubMenu returns the new child, so later calls go one level deeper.
 */
using CommunityToolkit.Mvvm.Input;
using SiMon_Common.Enums;
using SiMon_Common.Models;

namespace SiMon_Common.Utility;

public static class MenuBuilder
{
    public static TopLevelMenuItemCommand TopLevelCommand(string header, IRelayCommand command,
        CommandArgs? args = null)
    {
        // This flag must be read before ??= swaps a null args for the default, or the case of no
        // args could not be detected.
        var setParam = args == null;
        args ??= CommandArgs.Default;

        var menuItem = new TopLevelMenuItemCommand
        {
            Command = command,
            CommandParameter = args.CommandParameter,
            DisplayValue = header,
            Icon = args.Icon
        };
        // With no args given, the command receives the menu item itself as its parameter.
        if (setParam) menuItem.CommandParameter = menuItem;
        return menuItem;
    }

    public static TopLevelMenuItemGroup TopLevelSubMenu(string header, GroupArgs? args = null)
    {
        args ??= GroupArgs.Default;

        return new TopLevelMenuItemGroup { DisplayValue = header, Icon = args.Icon };
    }

    public static MenuItemGroup AddCommand(this MenuItemGroup dataItem, string header, IRelayCommand command,
        CommandArgs? args = null)
    {
        var setParam = args == null;
        args ??= CommandArgs.Default;

        var subItem = new SubMenuItemCommand
        {
            Command = command,
            CommandParameter = args.CommandParameter,
            DisplayValue = header,
            Icon = args.Icon,
            ShortcutDescription = args.Shortcut
        };

        if (setParam) subItem.CommandParameter = subItem;

        dataItem.SubMenuItems.Add(subItem);
        return dataItem;
    }

    public static MenuItemGroup AddSubMenu(this MenuItemGroup dataItem, string header, GroupArgs? args = null)
    {
        args ??= GroupArgs.Default;

        var subItem = new SubMenuItemGroup { DisplayValue = header, Icon = args.Icon };
        dataItem.SubMenuItems.Add(subItem);
        // Returns the child rather than dataItem, so the chain continues inside the new group.
        return subItem;
    }

    public static MenuItemGroup AddDivider(this MenuItemGroup dataItem)
    {
        dataItem.SubMenuItems.Add(new MenuDivider());
        return dataItem;
    }
}

public class MenuArgs
{
    public MenuIconKind Icon { get; set; }
}

internal static class MenuBuilderExample
{
    private static MenuItemData CreateSaveMenu()
    {
        var command = new RelayCommand(() => { });

        var saveMenu = MenuBuilder.TopLevelSubMenu("Save");
        // "CSV file" and "Excel file" land under "As file", because AddSubMenu moved the chain
        // into that group, while "In memory" stays directly under "Save".
        saveMenu
            .AddCommand("In memory", command)
            .AddSubMenu("As file")
            .AddCommand("CSV file", command)
            .AddCommand("Excel file", command);
        return saveMenu;
    }
}
