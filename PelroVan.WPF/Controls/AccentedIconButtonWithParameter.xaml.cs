/*
 * Defines a second WPF user control with the same seven dependency properties (text, command,
 * command parameter, icon kind, icon size, height and margin), the same defaults, the same CLR
 * wrappers and the same Click forwarding as AccentedIconButton. The properties are registered in
 * this type's static initializer, and the constructor loads the companion markup. A click passes
 * through Button_Clicked, which raises Click with this control as sender, so callers subscribe
 * here and not on inner elements.
 */
using MahApps.Metro.IconPacks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PelroVan.WPF.Controls
{
    public partial class AccentedIconButtonWithParameter : UserControl
    {

        /// <summary>
        /// These properties are registered with AccentedIconButtonWithParameter as owner, so they
        /// are separate from the same-named properties on AccentedIconButton and setting one never
        /// affects the other.
        /// </summary>
        public static readonly DependencyProperty ButtonTextProperty =
            DependencyProperty.Register("ButtonText", typeof(string), typeof(AccentedIconButtonWithParameter), new PropertyMetadata("Button", ButtonTextPropertyChanged));
        public static readonly DependencyProperty ButtonCommandProperty =
            DependencyProperty.Register("ButtonCommand", typeof(ICommand), typeof(AccentedIconButtonWithParameter), new PropertyMetadata(null, ButtonCommandPropertyChanged));
        public static readonly DependencyProperty ButtonCommandParameterProperty =
            DependencyProperty.Register("ButtonCommandParameter", typeof(object), typeof(AccentedIconButtonWithParameter), new PropertyMetadata(null, ButtonCommandParameterPropertyChanged));
        /// <summary>
        /// As in the other control, the default icon is a raw enum number cast to the kind type
        /// rather than a named member.
        /// </summary>
        public static readonly DependencyProperty ButtonIconProperty =
            DependencyProperty.Register("ButtonIcon", typeof(PackIconForkAwesomeKind), typeof(AccentedIconButtonWithParameter), new PropertyMetadata((PackIconForkAwesomeKind)556, ButtonIconPropertyChanged));
        /// <summary>
        /// Double literals are needed here too, because an int default for a double property is
        /// rejected when the property is registered.
        /// </summary>
        public static readonly DependencyProperty IconSizeProperty =
            DependencyProperty.Register("IconSize", typeof(double), typeof(AccentedIconButtonWithParameter), new PropertyMetadata(16.0, IconSizePropertyChanged));
        public static readonly DependencyProperty ButtonHeightProperty =
            DependencyProperty.Register("ButtonHeight", typeof(double), typeof(AccentedIconButtonWithParameter), new PropertyMetadata(30.0, ButtonHeightPropertyChanged));
        public static readonly DependencyProperty ButtonMarginProperty =
            DependencyProperty.Register("ButtonMargin", typeof(double), typeof(AccentedIconButtonWithParameter), new PropertyMetadata(5.0, ButtonMarginPropertyChanged));

        public AccentedIconButtonWithParameter()
        {
            // Loads the generated markup; named elements stay null before this call.
            InitializeComponent();
        }

        /// <summary>
        /// Not routed, so parent elements cannot catch it by bubbling; they must attach a handler
        /// to this control.
        /// </summary>
        public event RoutedEventHandler Click;

        private void Button_Clicked(object sender, RoutedEventArgs e)
        {
            // Sender becomes this control while the original args, with their Source and Handled
            // flags, pass through; with nothing subscribed the call is skipped.
            Click?.Invoke(this, e);
        }

        /// <summary>
        /// Bindings and markup call SetValue directly, so the wrapper must stay a bare forwarder
        /// for its behaviour to match theirs.
        /// </summary>
        public string ButtonText
        {
            get => (string)GetValue(ButtonTextProperty);
            set => SetValue(ButtonTextProperty, value);
        }
        /// <summary>
        /// WPF invokes this only when the effective value actually changes, not when a value equal
        /// to the current one is set again.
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
            // A null new value fails "is object", so resetting the parameter to null does not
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
            // The property can only hold a double, so the value test accepts every number,
            // including 0 and NaN.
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
