/*
 * Defines a WPF user control that exposes its text, command, command parameter, icon kind, icon
 * size, height and margin as dependency properties, so markup can set, style or bind them. Each
 * property is registered once, in the type's static initializer, with a default value and a static
 * change callback, and each has a CLR wrapper that only forwards to GetValue or SetValue. The
 * constructor loads the companion markup. Clicks leave the control through a plain Click event
 * that Button_Clicked raises with the control itself as sender.
 */
using MahApps.Metro.IconPacks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PelroVan.WPF.Controls
{
    public partial class AccentedIconButton : UserControl
    {

        /// <summary>
        /// The text starts as "Button" until a caller or binding sets it; every registration pairs
        /// a default with the static callback that WPF runs when the effective value changes.
        /// </summary>
        public static readonly DependencyProperty ButtonTextProperty =
            DependencyProperty.Register("ButtonText", typeof(string), typeof(AccentedIconButton), new PropertyMetadata("Button", ButtonTextPropertyChanged));
        public static readonly DependencyProperty ButtonCommandProperty =
            DependencyProperty.Register("ButtonCommand", typeof(ICommand), typeof(AccentedIconButton), new PropertyMetadata(null, ButtonCommandPropertyChanged));
        public static readonly DependencyProperty ButtonCommandParameterProperty =
            DependencyProperty.Register("ButtonCommandParameter", typeof(object), typeof(AccentedIconButton), new PropertyMetadata(null, ButtonCommandParameterPropertyChanged));
        /// <summary>
        /// The default icon is a raw enum number cast to the kind type, so which icon it picks
        /// depends on that enum's numbering, not on a named member.
        /// </summary>
        public static readonly DependencyProperty ButtonIconProperty =
            DependencyProperty.Register("ButtonIcon", typeof(PackIconForkAwesomeKind), typeof(AccentedIconButton), new PropertyMetadata((PackIconForkAwesomeKind)556, ButtonIconPropertyChanged));
        /// <summary>
        /// The defaults 16.0, 30.0 and 5.0 are written as double literals because WPF rejects a
        /// boxed int default for a double property at registration, which would make the type's
        /// static initialization fail.
        /// </summary>
        public static readonly DependencyProperty IconSizeProperty =
            DependencyProperty.Register("IconSize", typeof(double), typeof(AccentedIconButton), new PropertyMetadata(16.0, IconSizePropertyChanged));
        public static readonly DependencyProperty ButtonHeightProperty =
            DependencyProperty.Register("ButtonHeight", typeof(double), typeof(AccentedIconButton), new PropertyMetadata(30.0, ButtonHeightPropertyChanged));
        public static readonly DependencyProperty ButtonMarginProperty =
            DependencyProperty.Register("ButtonMargin", typeof(double), typeof(AccentedIconButton), new PropertyMetadata(5.0, ButtonMarginPropertyChanged));

        public AccentedIconButton()
        {
            // Loads the generated markup part; elements named in the markup are null until this
            // runs.
            InitializeComponent();
        }

        /// <summary>
        /// A plain CLR event, not a routed one, so it does not bubble; handlers must subscribe on
        /// this control directly.
        /// </summary>
        public event RoutedEventHandler Click;

        /// <summary>
        /// Replaces the sender with this control but passes the incoming args on unchanged, so
        /// their Source and Handled state come from the originating event; with no subscribers the
        /// null-conditional call does nothing.
        /// </summary>
        private void Button_Clicked(object sender, RoutedEventArgs e)
        {
            Click?.Invoke(this, e);
        }
        
        /// <summary>
        /// XAML and bindings set the dependency property directly and bypass this setter, so any
        /// logic added to a wrapper would not run for them; change handling belongs in the
        /// callback.
        /// </summary>
        public string ButtonText
        {
            get => (string)GetValue(ButtonTextProperty);
            set => SetValue(ButtonTextProperty, value);
        }
        /// <summary>
        /// The pattern match tests both the instance type and the new value, and it fails when the
        /// new value is null, so clearing the text skips the block.
        /// </summary>
        private static void ButtonTextPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is AccentedIconButton c && e.NewValue is string newValue)
            {
            }
        }

        public ICommand ButtonCommand
        {
            get => (ICommand)GetValue(ButtonCommandProperty);
            set => SetValue(ButtonCommandProperty, value);
        }
        private static void ButtonCommandPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is AccentedIconButton c && e.NewValue is ICommand newValue)
            {
            }
        }

        public object ButtonCommandParameter
        {
            get => GetValue(ButtonCommandParameterProperty);
            set => SetValue(ButtonCommandParameterProperty, value);
        }
        private static void ButtonCommandParameterPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // "is object" is false only for null, so setting the parameter back to null does not
            // enter the block.
            if (d is AccentedIconButton c && e.NewValue is object newValue)
            {
            }
        }

        public PackIconForkAwesomeKind ButtonIcon
        {
            get => (PackIconForkAwesomeKind)GetValue(ButtonIconProperty);
            set => SetValue(ButtonIconProperty, value);
        }

        private static void ButtonIconPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is AccentedIconButton c && e.NewValue is PackIconForkAwesomeKind newValue)
            {

            }
        }

        public double IconSize
        {
            get => (double)GetValue(IconSizeProperty);
            set => SetValue(IconSizeProperty, value);
        }

        private static void IconSizePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // The property accepts only doubles, so this test passes for every value, including 0
            // and NaN.
            if (d is AccentedIconButton c && e.NewValue is double newValue)
            {

            }
        }

        public double ButtonHeight
        {
            get => (double)GetValue(ButtonHeightProperty);
            set => SetValue(ButtonHeightProperty, value);
        }

        private static void ButtonHeightPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is AccentedIconButton c && e.NewValue is double newValue)
            {

            }
        }

        public double ButtonMargin
        {
            get => (double)GetValue(ButtonMarginProperty);
            set => SetValue(ButtonMarginProperty, value);
        }

        private static void ButtonMarginPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is AccentedIconButton c && e.NewValue is double newValue)
            {

            }
        }
    }
}
