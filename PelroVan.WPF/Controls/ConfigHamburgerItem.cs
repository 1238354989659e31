/*
 * Extends the MahApps hamburger menu icon item with extra settings for a menu entry: whether it is
 * a sub-item or opens a sub-menu, a numeric badge value, navigation and direct-command parameters,
 * preview content and highlighting. Most settings are dependency properties, so bindings and
 * styles can set them. ContainedItems holds child entries, and IsSubMenuOpen tracks whether they
 * are shown. Within this class, its own PropertyChanged event is raised for two properties:
 * IsSubMenuOpen, through SetProperty, and NumberBatchValue, through its change callback.
 */
using MahApps.Metro.Controls;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Windows;

namespace PelroVan.WPF.Controls;

/// <summary>
/// In the debugger, each item shows as its Label, which comes from the MahApps base item, followed
/// by the IsSubItem flag.
/// </summary>
[DebuggerDisplay("{Label}, is sub: {IsSubItem}")]
public class ConfigHamburgerItem : HamburgerMenuIconItem, INotifyPropertyChanged
{
    #region PropertyChanged
    /// <summary>
    /// Each registration gives a name that must match its CLR wrapper below, the type that the
    /// wrapper casts to, a default and a change callback. WPF calls the callback only when the new
    /// value differs from the old one. Bindings and styles set values through the dependency
    /// property system without going through the wrapper setters.
    /// </summary>
    public static readonly DependencyProperty IsSubItemProperty = DependencyProperty.Register("IsSubItem", typeof(bool), typeof(ConfigHamburgerItem), new PropertyMetadata(false, IsSubItemPropertyChanged));

    public static readonly DependencyProperty HasSubMenuProperty = DependencyProperty.Register("HasSubMenu", typeof(bool), typeof(ConfigHamburgerItem), new PropertyMetadata(false, HasSubMenuPropertyChanged));

    public static readonly DependencyProperty HasNumberBatchProperty = DependencyProperty.Register("HasNumberBatch", typeof(bool), typeof(ConfigHamburgerItem), new PropertyMetadata(false, HasNumberBatchPropertyChanged));

    /// <summary>
    /// Defaults to 0, and the wrapper casts GetValue to int, so the registered type must stay int.
    /// </summary>
    public static readonly DependencyProperty NumberBatchValueProperty = DependencyProperty.Register("NumberBatchValue", typeof(int), typeof(ConfigHamburgerItem), new PropertyMetadata(0, NumberBatchValuePropertyChanged));

    public static readonly DependencyProperty HasNavigationParameterProperty = DependencyProperty.Register("HasNavigationParameter", typeof(bool), typeof(ConfigHamburgerItem), new PropertyMetadata(false, HasNavigationParameterPropertyChanged));

    public static readonly DependencyProperty NavigationParameterProperty = DependencyProperty.Register("NavigationParameter", typeof(object), typeof(ConfigHamburgerItem), new PropertyMetadata(null, NavigationParameterPropertyChanged));

    public static readonly DependencyProperty HasDirectCommandProperty = DependencyProperty.Register("HasDirectCommand", typeof(bool), typeof(ConfigHamburgerItem), new PropertyMetadata(false, HasDirectCommandPropertyChanged));

    public static readonly DependencyProperty DirectCommandParameterProperty = DependencyProperty.Register("DirectCommandParameter", typeof(object), typeof(ConfigHamburgerItem), new PropertyMetadata(null, DirectCommandParameterPropertyChanged));

    public static readonly DependencyProperty HasPreviewProperty = DependencyProperty.Register("HasPreview", typeof(bool), typeof(ConfigHamburgerItem), new PropertyMetadata(false, HasPreviewPropertyChanged));

    public static readonly DependencyProperty PreviewProperty = DependencyProperty.Register("Preview", typeof(object), typeof(ConfigHamburgerItem), new PropertyMetadata(null, PreviewPropertyChanged));

    public static readonly DependencyProperty ShowHighlightingProperty = DependencyProperty.Register("ShowHighlighting", typeof(bool), typeof(ConfigHamburgerItem), new PropertyMetadata(false, ShowHighlightingPropertyChanged));

    private bool _IsSubMenuOpen;
    /// <summary>
    /// This is a plain field-backed property, not a dependency property, so bindings learn of
    /// changes only through the PropertyChanged event that SetProperty raises.
    /// </summary>
    public bool IsSubMenuOpen
    {
        get => _IsSubMenuOpen;
        set => SetProperty(ref _IsSubMenuOpen, value);
    }

    /// <summary>
    /// Holds the child entries and starts as an empty collection. The collection reports its own
    /// adds and removals, but assigning a new collection raises no PropertyChanged.
    /// </summary>
    public ObservableCollection<ConfigHamburgerItem> ContainedItems { get; set; } = [];
    #endregion PropertyChanged

    #region INotifyPropertyChanged
    /// <summary>
    /// The no-op handler keeps the event non-null, because outside subscribers have no reference to
    /// this anonymous delegate and so cannot remove it.
    /// </summary>
    public event PropertyChangedEventHandler PropertyChanged = new((a, b) => { });

    public ConfigHamburgerItem()
    {
        // This runs before XAML or initializers set any properties, so HasSubMenu still holds its
        // default false and IsSubMenuOpen starts false. HasSubMenuPropertyChanged does not touch
        // IsSubMenuOpen, so later HasSubMenu changes do not reach it.
        IsSubMenuOpen = HasSubMenu;
    }

    public bool IsSubItem
    {
        get => (bool)GetValue(IsSubItemProperty);
        set => SetValue(IsSubItemProperty, value);
    }

    private static void IsSubItemPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
    }

    public bool HasSubMenu
    {
        get => (bool)GetValue(HasSubMenuProperty);
        set => SetValue(HasSubMenuProperty, value);
    }

    private static void HasSubMenuPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
    }

    public bool HasNumberBatch
    {
        get => (bool)GetValue(HasNumberBatchProperty);
        set => SetValue(HasNumberBatchProperty, value);
    }

    private static void HasNumberBatchPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
    }

    public int NumberBatchValue
    {
        get => (int)GetValue(NumberBatchValueProperty);
        set => SetValue(NumberBatchValueProperty, value);
    }

    private static void NumberBatchValuePropertyChanged(DependencyObject d,DependencyPropertyChangedEventArgs e)
    {
        if (d is ConfigHamburgerItem configItem)
        {
            // Passes the dependency property change on to PropertyChanged listeners. The name is
            // given explicitly because CallerMemberName would otherwise supply this callback's
            // name. Setting 3 and then 3 again raises nothing the second time, since WPF skips the
            // callback for equal values.
            configItem.OnPropertyChanged(nameof(NumberBatchValue));
        }
    }


    public bool HasNavigationParameter
    {
        get => (bool)GetValue(HasNavigationParameterProperty);
        set => SetValue(HasNavigationParameterProperty, value);
    }

    private static void HasNavigationParameterPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {


        if (d is ConfigHamburgerItem configItem
              && e.NewValue is bool val)
        {
        }
    }


    public object NavigationParameter
    {
        get => GetValue(NavigationParameterProperty);
        set => SetValue(NavigationParameterProperty, value);
    }

    private static void NavigationParameterPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d is ConfigHamburgerItem && e.NewValue is not null)
        {
        }
    }

    public bool HasDirectCommand
    {
        get => (bool)GetValue(HasDirectCommandProperty);
        set => SetValue(HasDirectCommandProperty, value);
    }

    private static void HasDirectCommandPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
    }

    public object DirectCommandParameter
    {
        get => GetValue(DirectCommandParameterProperty);
        set => SetValue(DirectCommandParameterProperty, value);
    }

    private static void DirectCommandParameterPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d is ConfigHamburgerItem && e.NewValue is not null)
        {
        }
    }

    public bool HasPreview
    {
        get => (bool)GetValue(HasPreviewProperty);
        set => SetValue(HasPreviewProperty, value);
    }

    private static void HasPreviewPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d is ConfigHamburgerItem && e.NewValue is not null)
        {
        }
    }


    public object Preview
    {
        get => GetValue(PreviewProperty);
        set => SetValue(PreviewProperty, value);
    }

    private static void PreviewPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d is ConfigHamburgerItem && e.NewValue is not null)
        {
        }
    }

    public bool ShowHighlighting
    {
        get => (bool)GetValue(ShowHighlightingProperty);
        set => SetValue(ShowHighlightingProperty, value);
    }

    private static void ShowHighlightingPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {

        if (d is ConfigHamburgerItem configItem
              && e.NewValue is bool val)
        {
        }

    }

    /// <summary>
    /// The property parameter defaults to the calling member's name. SetProperty passes on the name
    /// it captured from the setter that called it.
    /// </summary>
    protected void OnPropertyChanged([CallerMemberName] string property = "")
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(property));
    }

#pragma warning disable RCS1175 // Unused 'this'.
    /// <summary>
    /// Stores the value and raises PropertyChanged only when the static Equals finds it different.
    /// For example, setting IsSubMenuOpen to true while it is already true raises nothing.
    /// </summary>
    private void SetProperty<T>(ref T property, T value, [CallerMemberName] string propertyName = "")
    {
        try
        {
            if (Equals(property, value))
                return;

            property = value;
            OnPropertyChanged(propertyName);
        }
        catch (Exception ex)
        {
            // Any exception, including one thrown by a PropertyChanged handler, goes to debug
            // output and does not reach the setter's caller. If a handler throws, the field
            // already holds the new value.
            Debug.WriteLine(ex);
        }
    }
    #endregion INotifyPropertyChanged
}
