/*
 * Shows a message string and raises ShowMoreInformation when its button is clicked. MessageText is
 * coerced each time it is set: if MessageTextLimit is positive and the text is longer, the text is
 * shortened with the Truncate extension and a ".." marker. The limit is read at that moment and
 * its changed handler does nothing, so set MessageTextLimit before MessageText.
 */
using SiMon_Classes;
using System;
using System.Windows;

namespace PelroVan.WPF.Controls;

/// <summary>
/// Interaction logic for BackgroundMessageControl.xaml
/// </summary>
public partial class BackgroundMessageControl
{
    [System.Diagnostics.CodeAnalysis.SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "Styling")]
    public static readonly DependencyProperty MessageTextProperty = DependencyProperty.Register(nameof(MessageText), typeof(string), typeof(BackgroundMessageControl),
        new PropertyMetadata("", MessageTextPropertyChanged, MessageTextCoerceValue));

    [System.Diagnostics.CodeAnalysis.SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "Styling")]
    public static readonly DependencyProperty MessageTextLimitProperty = DependencyProperty.Register(nameof(MessageTextLimit), typeof(int), typeof(BackgroundMessageControl),
        new PropertyMetadata(-1, MessageTextLimitPropertyChanged, MessageTextLimitCoerceValue));

    public event EventHandler? ShowMoreInformation;

    public BackgroundMessageControl()
    {
        InitializeComponent();
    }


    #region Properties

    public string MessageText
    {
        get => (string)GetValue(MessageTextProperty);
        set => SetValue(MessageTextProperty, value);

    }

    private static void MessageTextPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {

    }

    /// <summary>
    /// Null, whitespace-only and non-string values are returned unchanged, as are values for any
    /// other kind of object.
    /// </summary>
    private static object MessageTextCoerceValue(DependencyObject d, object newValue)
    {
        if (d is not BackgroundMessageControl control)
            return newValue;

        if (newValue is not string rawMessage || string.IsNullOrWhiteSpace(rawMessage))
            return newValue;

        int limit = control.MessageTextLimit;
        // A limit of zero or less turns shortening off. For example, the default of -1 keeps a
        // 200-character message whole.
        if (limit <= 0 || rawMessage.Length <= limit)
            return rawMessage;

        return rawMessage.Truncate(limit, "..");
    }

    public int MessageTextLimit
    {
        get => (int)GetValue(MessageTextLimitProperty);
        set => SetValue(MessageTextLimitProperty, value);
    }

    private static void MessageTextLimitPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {

    }
    private static object MessageTextLimitCoerceValue(DependencyObject d, object newValue)
    {
        if (newValue is not int value)
            return newValue;

        // A limit of 0 becomes 75, so setting zero turns on a 75-character limit. Negative values
        // pass through and turn shortening off.
        return value == 0 ? 75 : newValue;
    }

    #endregion


    #region Control Events
    private void Control_Loaded(object sender, RoutedEventArgs e)
    {

    }

    private void Control_Unloaded(object sender, RoutedEventArgs e)
    {

    }

    private void Button_Click(object sender, RoutedEventArgs e)
    {
        // Listeners get this control as the sender and no extra data. Nothing happens if there are
        // no subscribers.
        ShowMoreInformation?.Invoke(this, EventArgs.Empty);
    }
    #endregion
}
