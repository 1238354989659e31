/*
 * Code-behind for a Badge user control that exposes colours, text, an active flag, a border toggle
 * and a click command as dependency properties. Of these, only the border toggle has behaviour in
 * this file. ShowBadgeBorder is turned into a 0 or 1 pixel Thickness stored in
 * BadgeBorderThickness, which raises PropertyChanged through the toolkit-generated implementation.
 * That translation runs both when ShowBadgeBorder changes and when the control handles its load,
 * so the thickness is right even if the property never leaves its default.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;

namespace PelroVan.WPF.Controls
{
    [INotifyPropertyChanged]
    public partial class Badge
    {
        /// <summary>
        /// The toolkit generates a public BadgeBorderThickness property from this field, and its
        /// setter raises PropertyChanged. Set the value through that property, not the field, or no
        /// notification is sent.
        /// </summary>
        [ObservableProperty]
        private Thickness _BadgeBorderThickness;

        /// <summary>
        /// The brush properties start as null until a value is assigned or bound.
        /// </summary>
        public static readonly DependencyProperty PrimaryColorProperty = DependencyProperty.Register(
      "PrimaryColor", typeof(Brush), typeof(Badge), new PropertyMetadata(default(Brush), PrimaryColorPropertyChanged));

        public static readonly DependencyProperty SecondaryColorProperty = DependencyProperty.Register(
      "SecondaryColor", typeof(Brush), typeof(Badge), new PropertyMetadata(default(Brush), SecondaryColorPropertyChanged));

        /// <summary>
        /// Defaults to true, so a badge gets a 1-pixel border unless told otherwise. WPF does not
        /// invoke the change callback for a default value.
        /// </summary>
        public static readonly DependencyProperty ShowBadgeBorderProperty = DependencyProperty.Register(
      "ShowBadgeBorder", typeof(bool), typeof(Badge), new PropertyMetadata(true, ShowBadgeBorderPropertyChanged));

        /// <summary>
        /// The default is an empty string rather than null.
        /// </summary>
        public static readonly DependencyProperty TextProperty = DependencyProperty.Register(
      "Text", typeof(string), typeof(Badge), new PropertyMetadata("", TextPropertyChanged));

        public static readonly DependencyProperty IsActiveProperty = DependencyProperty.Register(
      "IsActive", typeof(bool), typeof(Badge), new PropertyMetadata(true, IsActivePropertyChanged));

        public static readonly DependencyProperty ClickCommandProperty = DependencyProperty.Register(
      "ClickCommand", typeof(ICommand), typeof(Badge), new PropertyMetadata(default(ICommand), ClickCommandPropertyChanged));

        public static readonly DependencyProperty ClickCommandParameterProperty = DependencyProperty.Register(
      "ClickCommandParameter", typeof(object), typeof(Badge), new PropertyMetadata(default(object), ClickCommandParameterPropertyChanged));

        public Badge()
        {
            // Loads the markup-defined content; it must run before any named element from the
            // markup is used.
            InitializeComponent();
        }

        #region Properties

        public Brush PrimaryColor
        {
            get => (Brush)GetValue(PrimaryColorProperty);
            set => SetValue(PrimaryColorProperty, value);
        }

        private static void PrimaryColorPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is Badge usercontrol && e.NewValue is Brush parameter)
            {
            }
        }

        public Brush SecondaryColor
        {
            get => (Brush)GetValue(SecondaryColorProperty);
            set => SetValue(SecondaryColorProperty, value);
        }

        private static void SecondaryColorPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is Badge usercontrol && e.NewValue is Brush parameter)
            {
            }
        }

        public bool ShowBadgeBorder
        {
            get => (bool)GetValue(ShowBadgeBorderProperty);
            set => SetValue(ShowBadgeBorderProperty, value);
        }

        /// <summary>
        /// WPF calls this only when the effective value actually changes, for example from true to
        /// false. Because a bool pattern always matches a boxed bool, every change on a Badge
        /// reaches UpdateBadgeBorder.
        /// </summary>
        private static void ShowBadgeBorderPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is Badge usercontrol && e.NewValue is bool parameter)
            {
                usercontrol.UpdateBadgeBorder(parameter);
            }
        }

        public string Text
        {
            get => (string)GetValue(TextProperty);
            set => SetValue(TextProperty, value);
        }

        private static void TextPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is Badge usercontrol && e.NewValue is string parameter)
            {
            }
        }

        public bool IsActive
        {
            get => (bool)GetValue(IsActiveProperty);
            set => SetValue(IsActiveProperty, value);
        }

        private static void IsActivePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is Badge usercontrol && e.NewValue is bool parameter)
            {
            }
        }

        public ICommand ClickCommand
        {
            get => (ICommand)GetValue(ClickCommandProperty);
            set => SetValue(ClickCommandProperty, value);
        }

        private static void ClickCommandPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is Badge usercontrol && e.NewValue is ICommand parameter)
            {
            }
        }

        public object ClickCommandParameter
        {
            get => GetValue(ClickCommandParameterProperty);
            set => SetValue(ClickCommandParameterProperty, value);
        }

        private static void ClickCommandParameterPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is Badge usercontrol && e.NewValue is object parameter)
            {
            }
        }

        #endregion Properties

        #region Events Handling

        /// <summary>
        /// Applies the current ShowBadgeBorder value once loaded, which covers the default-true
        /// case where ShowBadgeBorderPropertyChanged never fired.
        /// </summary>
        private void Control_Loaded(object sender, RoutedEventArgs e)
        {
            UpdateBadgeBorder(ShowBadgeBorder);
        }

        #endregion Events Handling

        #region PrivateHelperRoutines

        /// <summary>
        /// Maps the flag to a uniform thickness: true gives Thickness(1) on all four sides, and
        /// false gives Thickness(0).
        /// </summary>
        private void UpdateBadgeBorder(bool value)
        {
            double borderThickness = value ? 1.0 : 0.0;
            // Assigning through the generated property notifies listeners; assigning an equal
            // value raises no notification.
            BadgeBorderThickness = new Thickness(borderThickness);
        }

        #endregion PrivateHelperRoutines
    }
}
