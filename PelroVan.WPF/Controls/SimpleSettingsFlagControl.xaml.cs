/*
 * A user control for one on/off setting, exposing a header, a switch for showing that header, a
 * description and the boolean flag itself as dependency properties so XAML can bind them. Each
 * property is registered once as a static field with a default and a change callback, and is read
 * and written through a CLR wrapper over GetValue and SetValue. The constructor loads the
 * control's markup.
 */
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Interaktionslogik für SimpleSettingsFlagControl.xaml
    /// </summary>
    public partial class SimpleSettingsFlagControl : UserControl
    {
        #region Dependency Properties
        /// <summary>
        /// Until set, Header reads back the literal text "Header". The registered name must match
        /// the wrapper property, because XAML and bindings resolve the property by that name and
        /// call SetValue directly, skipping the wrapper.
        /// </summary>
        public static readonly DependencyProperty HeaderProperty = DependencyProperty.Register("Header", typeof(string),
            typeof(SimpleSettingsFlagControl), new PropertyMetadata("Header", new PropertyChangedCallback(HeaderPropertyChanged)));

        /// <summary>
        /// Defaults to true, so a control placed without setting HasHeader is treated as having a
        /// header.
        /// </summary>
        public static readonly DependencyProperty HasHeaderProperty = DependencyProperty.Register("HasHeader", typeof(bool),
            typeof(SimpleSettingsFlagControl), new PropertyMetadata(true, new PropertyChangedCallback(HasHeaderPropertyChanged)));

        public static readonly DependencyProperty DescriptionProperty = DependencyProperty.Register("Description", typeof(string),
            typeof(SimpleSettingsFlagControl), new PropertyMetadata("Description", new PropertyChangedCallback(DescriptionPropertyChanged)));

        /// <summary>
        /// Defaults to false. The cast in the getter holds because the property is registered as
        /// bool and so only ever stores a bool.
        /// </summary>
        public static readonly DependencyProperty FlagSettingProperty = DependencyProperty.Register("FlagSetting", typeof(bool),
            typeof(SimpleSettingsFlagControl), new PropertyMetadata(false, new PropertyChangedCallback(FlagSettingPropertyChanged)));
        #endregion Dependency Properties

        #region Callbacks for DependencyProperties
        public string Header
        {
            get { return (string)GetValue(HeaderProperty); }
            set { SetValue(HeaderProperty, value); }
        }
        private static void HeaderPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if ((d is SimpleSettingsFlagControl control) && (e.NewValue is string))
            {
            }
        }

        public bool HasHeader
        {
            get { return (bool)GetValue(HasHeaderProperty); }
            set { SetValue(HasHeaderProperty, value); }
        }
        private static void HasHeaderPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if ((d is SimpleSettingsFlagControl control) && (e.NewValue is bool hasHeader))
            {
            }
        }

        public string Description
        {
            get { return (string)GetValue(DescriptionProperty); }
            set { SetValue(DescriptionProperty, value); }
        }
        private static void DescriptionPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if ((d is SimpleSettingsFlagControl control) && (e.NewValue is string))
            {
            }
        }

        public bool FlagSetting
        {
            get { return (bool)GetValue(FlagSettingProperty); }
            set { SetValue(FlagSettingProperty, value); }
        }
        private static void FlagSettingPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if ((d is SimpleSettingsFlagControl control) && (e.NewValue is bool flag))
            {
            }
        }
        #endregion Callbacks for DependencyProperties

        public SimpleSettingsFlagControl()
        {
            // Loads the XAML part of this class; it must run before any element defined there is
            // touched.
            InitializeComponent();
        }
    }
}
