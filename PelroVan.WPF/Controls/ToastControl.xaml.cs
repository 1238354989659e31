/*
 * Shows a message as a toast. Setting IsToastVisible to true makes the control visible and starts
 * a timer. The timer's tick, or a left click, sets the property back to false, which collapses the
 * control. IsToastVisible binds two-way by default, so a bound source learns that the toast was
 * hidden.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;

namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Shows ToastMessage while IsToastVisible is true. Each time it is made visible it hides
    /// itself again after DisplayDuration, or when clicked; a binding takes the hiding back to its source.
    /// </summary>
    public partial class ToastControl : UserControl
    {
        public static readonly DependencyProperty IsToastVisibleProperty = DependencyProperty.Register(
            nameof(IsToastVisible), typeof(bool), typeof(ToastControl),
            new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, IsToastVisiblePropertyChanged));

        public static readonly DependencyProperty ToastMessageProperty = DependencyProperty.Register(
            nameof(ToastMessage), typeof(string), typeof(ToastControl), new PropertyMetadata(""));

        private readonly DispatcherTimer _HideTimer;

        public ToastControl()
        {
            InitializeComponent();
            // Starts collapsed to match the property's default of false, because the change
            // callback runs only on later changes.
            Visibility = Visibility.Collapsed;

            // The interval is read once here; DisplayDuration is get-only, so every show lasts
            // five seconds.
            _HideTimer = new DispatcherTimer { Interval = DisplayDuration };
            // The tick only clears the property; the change callback then stops the timer, so it
            // fires once per show.
            _HideTimer.Tick += (s, e) => IsToastVisible = false;
        }

        public static TimeSpan DisplayDuration { get; } = TimeSpan.FromSeconds(5);

        public bool IsToastVisible
        {
            get => (bool)GetValue(IsToastVisibleProperty);
            set => SetValue(IsToastVisibleProperty, value);
        }

        public string ToastMessage
        {
            get => (string)GetValue(ToastMessageProperty);
            set => SetValue(ToastMessageProperty, value);
        }

        private static void IsToastVisiblePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is not ToastControl control || e.NewValue is not bool isVisible) return;

            // Stopping first drops a pending tick when hiding and makes each show count the full
            // duration from now. Setting true while already true does not restart it, since the
            // callback runs only when the value changes.
            control._HideTimer.Stop();
            control.Visibility = isVisible ? Visibility.Visible : Visibility.Collapsed;
            if (isVisible) control._HideTimer.Start();
        }

        private void Toast_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            IsToastVisible = false;
        }
    }
}
