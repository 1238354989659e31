/*
 * A button whose header text, description text and ForkAwesome icon kind are dependency
 * properties, so a template or caller can bind them. Each static registration supplies a default
 * and a change callback, and each CLR wrapper reads and writes through GetValue and SetValue. The
 * constructor loads the button's XAML part.
 */
using MahApps.Metro.IconPacks;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Interaktionslogik für SplashScreenButton.xaml
    /// </summary>
    public partial class SplashScreenButton : Button
    {
        #region Dependency Properties
        /// <summary>
        /// Both text properties start with placeholder strings, "Header" and "Description", so
        /// reading an unset property returns that placeholder rather than null.
        /// </summary>
        public static readonly DependencyProperty ButtonHeaderProperty = DependencyProperty.Register("ButtonHeader", typeof(string),
            typeof(SplashScreenButton), new PropertyMetadata("Header", new PropertyChangedCallback(ButtonHeaderPropertyChanged)));

        public static readonly DependencyProperty ButtonDescriptionProperty = DependencyProperty.Register("ButtonDescription", typeof(string),
            typeof(SplashScreenButton), new PropertyMetadata("Description", new PropertyChangedCallback(ButtonDescriptionPropertyChanged)));

        /// <summary>
        /// An unset IconKind reads back as the Question icon kind. The getter's cast holds because
        /// the registered type is PackIconForkAwesomeKind.
        /// </summary>
        public static readonly DependencyProperty IconKindProperty = DependencyProperty.Register("IconKind", typeof(PackIconForkAwesomeKind),
            typeof(SplashScreenButton), new PropertyMetadata(PackIconForkAwesomeKind.Question, new PropertyChangedCallback(IconKindPropertyChanged)));
        #endregion Dependency Properties

        #region Callbacks for DependencyProperties
        public string ButtonHeader
        {
            get { return (string)GetValue(ButtonHeaderProperty); }
            set { SetValue(ButtonHeaderProperty, value); }
        }
        private static void ButtonHeaderPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if ((d is SplashScreenButton button) && (e.NewValue is string name))
            {
            }
        }

        public string ButtonDescription
        {
            get { return (string)GetValue(ButtonDescriptionProperty); }
            set { SetValue(ButtonDescriptionProperty, value); }
        }
        private static void ButtonDescriptionPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if ((d is SplashScreenButton button) && (e.NewValue is string description))
            {
            }
        }

        public PackIconForkAwesomeKind IconKind
        {
            get { return (PackIconForkAwesomeKind)GetValue(IconKindProperty); }
            // XAML and bindings set this property through SetValue by its registered name, not
            // through this setter, so logic placed here would be skipped.
            set { SetValue(IconKindProperty, value); }
        }
        private static void IconKindPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if ((d is SplashScreenButton button) && (e.NewValue is PackIconForkAwesomeKind iconKind))
            {
            }
        }
        #endregion Callbacks for DependencyProperties

        public SplashScreenButton()
        {
            // Loads the markup defined for this button in its XAML file.
            InitializeComponent();
        }
    }
}
