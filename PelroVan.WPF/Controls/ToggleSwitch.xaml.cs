/*
 * A WPF user control that holds a toggle state, display text, a command and a command parameter as
 * dependency properties, each registered with a change callback. A click handler flips the toggle
 * state through its property wrapper, so the change goes through the dependency property system
 * rather than a private field.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PelroVan.WPF.Controls;

/// <summary>
/// Interaction logic for ToggleSwitch.xaml
/// </summary>
public partial class ToggleSwitch : UserControl
{
    /// <summary>
    /// Defaults to false, so a new switch starts untoggled.
    /// </summary>
    public static readonly DependencyProperty IsToggledProperty = DependencyProperty.Register(
        nameof(IsToggled), typeof(bool), typeof(ToggleSwitch), new PropertyMetadata(default(bool), IsToggledPropertyChanged));

    /// <summary>
    /// Text defaults to string.Empty rather than null, so the getter's cast returns an empty string
    /// until a value is set.
    /// </summary>
    public static readonly DependencyProperty TextProperty = DependencyProperty.Register(
        nameof(Text), typeof(string), typeof(ToggleSwitch), new PropertyMetadata(string.Empty, TextPropertyChanged));

    public static readonly DependencyProperty ToggleCommandProperty = DependencyProperty.Register(
        nameof(ToggleCommand), typeof(ICommand), typeof(ToggleSwitch), new PropertyMetadata(default(ICommand), ToggleCommandPropertyChanged));

    /// <summary>
    /// Typed as object so any value can be supplied; it defaults to null.
    /// </summary>
    public static readonly DependencyProperty ToggleCommandParameterProperty = DependencyProperty.Register(
        nameof(ToggleCommandParameter), typeof(object), typeof(ToggleSwitch), new PropertyMetadata(default(object), ToggleCommandParameterPropertyChanged));

    public ToggleSwitch()
    {
        // Loads the XAML markup, which has to happen before any elements or handlers declared in
        // it are used.
        this.InitializeComponent();
    }

    public bool IsToggled
    {
        // Reads from the dependency property store, so the result reflects whatever bindings,
        // styles or SetValue calls last supplied.
        get => (bool)this.GetValue(IsToggledProperty);
        set => this.SetValue(IsToggledProperty, value);
    }

    private static void IsToggledPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        var c = d as ToggleSwitch;
        if (c is not null && e.NewValue is bool b)
        {
        }
    }

    public string Text
    {
        get => (string)this.GetValue(TextProperty);
        set => this.SetValue(TextProperty, value);
    }

    private static void TextPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        var c = d as ToggleSwitch;
        if (c is not null && e.NewValue is string s)
        {
        }
    }

    public ICommand ToggleCommand
    {
        get => (ICommand)this.GetValue(ToggleCommandProperty);
        set => this.SetValue(ToggleCommandProperty, value);
    }

    private static void ToggleCommandPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        var c = d as ToggleSwitch;
        if (c is not null && e.NewValue is ICommand command)
        {
        }
    }

    public object ToggleCommandParameter
    {
        get => this.GetValue(ToggleCommandParameterProperty);
        set => this.SetValue(ToggleCommandParameterProperty, value);
    }

    private static void ToggleCommandParameterPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        var c = d as ToggleSwitch;
        if (c is not null && e.NewValue is not null)
        {
        }
    }

    private void Button_Click(object sender, RoutedEventArgs e)
    {
        // Writes through the wrapper so that SetValue raises IsToggledPropertyChanged. For
        // example, false becomes true, and a second click returns it to false.
        this.IsToggled = !this.IsToggled;
    }
}
