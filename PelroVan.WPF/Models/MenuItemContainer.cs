/*
 * Bundles a menu entry's title, view type, hamburger menu item, icon and category, all fixed at
 * construction. The only settable member is a slot where a view instance can be stored and reused.
 */
using System;
using System.Windows.Controls;
using MahApps.Metro.Controls;
using MahApps.Metro.IconPacks;
using SiMon_Common.Enums;

namespace PelroVan.WPF.Models;

public class MenuItemContainer
{
    /// <summary>
    /// When omitted, the icon defaults to None and the category defaults to Home.
    /// </summary>
    public MenuItemContainer( string                          menuTitle,
                              Type                            viewType,
                              HamburgerMenuIconItem           menuitem,
                              PackIconForkAwesomeKind         iconKind     = PackIconForkAwesomeKind.None,
                              ViewCategory                    viewCategory = ViewCategory.Home
                             )
    {
        MenuTitle    = menuTitle;
        ViewType     = viewType;
        MenuItem     = menuitem;
        IconKind     = iconKind;
        ViewCategory = viewCategory;
    }

    public string               MenuTitle            { get; }
    public Type                 ViewType             { get; }
    public HamburgerMenuIconItem MenuItem             { get; }
    public PackIconForkAwesomeKind IconKind          { get; }
    public ViewCategory          ViewCategory        { get; }
    /// <summary>
    /// Stays null until something assigns a view; this class never creates one from ViewType.
    /// </summary>
    public UserControl?          CachedViewInstance  { get; set; }
}
