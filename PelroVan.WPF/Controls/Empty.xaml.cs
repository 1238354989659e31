/*
 * Holds the settings of an empty-state placeholder as three dependency properties: a hidden flag
 * defaulting to false, a message defaulting to "Nothing yet" and an icon kind from the MahApps
 * ForkAwesome pack. Each is registered with a default and a change callback. Each CLR property
 * only reads or writes the dependency property store, so bindings, styles and markup can set the
 * values.
 */
using System.Windows;
using System.Windows.Controls;
using MahApps.Metro.IconPacks;

namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Interaction logic for Empty.xaml
    /// </summary>
    public partial class Empty : UserControl
    {
        public Empty()
        {
            InitializeComponent();
        }

        public static readonly DependencyProperty IsHiddenProperty =
           DependencyProperty.Register(
           nameof(IsHidden), typeof(bool), typeof(Empty),
           new PropertyMetadata(defaultValue: false, IsHiddenPropertyChanged));

        /// <summary>
        /// Keep these wrappers free of logic: WPF sets dependency properties from markup and
        /// bindings by calling SetValue directly, so code placed here would be skipped.
        /// </summary>
        public bool IsHidden
        {
            get => (bool)GetValue(IsHiddenProperty);
            set => SetValue(IsHiddenProperty, value);
        }
        static void IsHiddenPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Empty uc = d as Empty;

            if (d is Empty && e.NewValue is bool)
            {

            }
        }

        public static readonly DependencyProperty EmptyTextProperty =
           DependencyProperty.Register(
           nameof(EmptyText), typeof(string), typeof(Empty),
           new PropertyMetadata(defaultValue: "Nothing yet", EmptyTextPropertyChanged));

        public string EmptyText
        {
            get => (string)GetValue(EmptyTextProperty);
            set => SetValue(EmptyTextProperty, value);
        }
        static void EmptyTextPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Empty uc = d as Empty;

            if (d is Empty && e.NewValue is string text)
            {

            }
        }

        /// <summary>
        /// The default icon is given as an integer cast to the enum, so it depends on the pack's
        /// numbering rather than on a named member.
        /// </summary>
        public static readonly DependencyProperty EmptyIconProperty =
           DependencyProperty.Register(
           nameof(EmptyIcon), typeof(PackIconForkAwesomeKind), typeof(Empty),
           new PropertyMetadata(defaultValue: (PackIconForkAwesomeKind)472, EmptyIconPropertyChanged));

        public PackIconForkAwesomeKind EmptyIcon
        {
            get => (PackIconForkAwesomeKind)GetValue(EmptyIconProperty);
            set => SetValue(EmptyIconProperty, value);
        }
        static void EmptyIconPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Empty uc = d as Empty;

            if (d is Empty && e.NewValue is PackIconForkAwesomeKind KIcon)
            {

            }
        }
    }
}
