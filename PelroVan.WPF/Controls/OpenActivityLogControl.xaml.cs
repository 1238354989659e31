/*
 * A button-like control that signals unread log entries by recoloring its icon and text and
 * swapping its tooltip, and passes its inner button's click on as a plain Click event.
 * HasNewLoggingEntries switches between two brushes cached at construction. ButtonText only
 * adjusts the left margin of the text block, so an empty label leaves no gap beside the icon. A
 * new control starts in the no-new-entries look.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace PelroVan.WPF.Controls;
/// <summary>
/// Interaction logic for OpenActivityLogControl.xaml
/// </summary>
public partial class OpenActivityLogControl : UserControl
{
    /// <summary>
    /// Raised with EventArgs.Empty, so handlers do not receive the inner button's routed event
    /// data.
    /// </summary>
    public event EventHandler Click;

    private readonly Brush _HasIssueIconForegroundBrush;
    private readonly Brush _NoIssueIconForegroundBrush;

    public OpenActivityLogControl()
    {
        InitializeComponent();

        // Needs a running Application. Each brush is looked up once here and stored. A missing key
        // or a non-Brush resource leaves that field null.
        // AccentBase marks new entries; Accent3 is the normal state.
        _HasIssueIconForegroundBrush = Application.Current.TryFindResource("MahApps.Brushes.AccentBase") as Brush;
        _NoIssueIconForegroundBrush = Application.Current.TryFindResource("MahApps.Brushes.Accent3") as Brush;

        // The property defaults to false, and the changed callback only runs when the value
        // changes. Without this call, the initial colors and tooltip would never be applied.
        SetHasNoNewLoggingEntries();
    }

    #region Properties
    public bool HasNewLoggingEntries
    {
        get => (bool)GetValue(HasNewLoggingEntriesProperty);
        set => SetValue(HasNewLoggingEntriesProperty, value);
    }
    public static readonly DependencyProperty HasNewLoggingEntriesProperty = DependencyProperty.Register(
        nameof(HasNewLoggingEntries),
        typeof(bool),
        typeof(OpenActivityLogControl),
        new PropertyMetadata(false, HasNewLoggingEntriesPropertyChanged));
    /// <summary>
    /// True maps to SetHasNewLoggingEntries and false to SetHasNoNewLoggingEntries. Setting the
    /// same value twice triggers no second update.
    /// </summary>
    private static void HasNewLoggingEntriesPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        var _targetControl = d as OpenActivityLogControl;
        if ((_targetControl is not null) && (e.NewValue is bool _hasNewEntries))
        {
            if (_hasNewEntries)
            {
                _targetControl.SetHasNewLoggingEntries();
            }
            else
            {
                _targetControl.SetHasNoNewLoggingEntries();
            }
        }
    }

    public string ButtonText
    {
        get => (string)GetValue(ButtonTextProperty);
        set => SetValue(ButtonTextProperty, value);
    }
    public static readonly DependencyProperty ButtonTextProperty = DependencyProperty.Register(
        nameof(ButtonText),
        typeof(string),
        typeof(OpenActivityLogControl),
        new PropertyMetadata("", ButtonTextPropertyChanged));
    private static void ButtonTextPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        var _targetControl = d as OpenActivityLogControl;
        // A null value fails the string pattern, so the previous margin stays. For example, "" or
        // "   " gives a zero margin, while "Log" gives a 5-pixel left margin separating the text
        // from the icon.
        if ((_targetControl is not null) && (e.NewValue is string _text))
        {
            if (string.IsNullOrWhiteSpace(_text))
            {
                _targetControl.AdditionalText_TextBlock.Margin = new Thickness(0);
            }
            else
            {
                _targetControl.AdditionalText_TextBlock.Margin = new Thickness(5, 0, 0, 0);
            }
        }
    }
    #endregion //Properties

    /// <summary>
    /// Both state setters give the text and the icon the same brush. They also overwrite the
    /// control's ToolTip, replacing any tooltip assigned from outside.
    /// </summary>
    private void SetHasNoNewLoggingEntries()
    {
        AdditionalText_TextBlock.Foreground = _NoIssueIconForegroundBrush;
        Icon.Foreground = _NoIssueIconForegroundBrush;
        ToolTip = "There are currently no new logging entries";
    }
    private void SetHasNewLoggingEntries()
    {
        AdditionalText_TextBlock.Foreground = _HasIssueIconForegroundBrush;
        Icon.Foreground = _HasIssueIconForegroundBrush;
        ToolTip = "Show log";
    }

    private void ShowLoggingEntriesButtonClick(object sender, RoutedEventArgs e)
    {
        // With no subscribers, the click does nothing.
        Click?.Invoke(this, EventArgs.Empty);
    }
}
