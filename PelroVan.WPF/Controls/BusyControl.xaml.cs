/*
 * The overlay's visibility follows IsBusy through the property-changed callback, and the
 * constructor collapses it first so it matches the false default before any binding sets a value.
 * Cancelled is raised only from the cancel button's click handler; what a cancel does is left to
 * its subscribers.
 */
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// An overlay shown while IsBusy is true, with a label and, where AllowCancellation is set, a
    /// cancel button that raises Cancelled. While not busy it is collapsed, so it takes no input.
    /// </summary>
    public partial class BusyControl : UserControl
    {
        public static readonly DependencyProperty IsBusyProperty = DependencyProperty.Register(
            nameof(IsBusy), typeof(bool), typeof(BusyControl), new PropertyMetadata(false, IsBusyPropertyChanged));

        public static readonly DependencyProperty LabelProperty = DependencyProperty.Register(
            nameof(Label), typeof(string), typeof(BusyControl), new PropertyMetadata(""));

        public static readonly DependencyProperty AllowCancellationProperty = DependencyProperty.Register(
            nameof(AllowCancellation), typeof(bool), typeof(BusyControl), new PropertyMetadata(false));

        public event EventHandler Cancelled;

        public BusyControl()
        {
            InitializeComponent();
            // Registering false as the default does not run the callback, so without this line the
            // overlay would stay visible until IsBusy first changed to true and back.
            Visibility = Visibility.Collapsed;
        }

        public bool IsBusy
        {
            get => (bool)GetValue(IsBusyProperty);
            set => SetValue(IsBusyProperty, value);
        }

        public string Label
        {
            get => (string)GetValue(LabelProperty);
            set => SetValue(LabelProperty, value);
        }

        public bool AllowCancellation
        {
            get => (bool)GetValue(AllowCancellationProperty);
            set => SetValue(AllowCancellationProperty, value);
        }

        private static void IsBusyPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // A value of another type or a call for another control changes nothing.
            if (d is BusyControl control && e.NewValue is bool isBusy)
                control.Visibility = isBusy ? Visibility.Visible : Visibility.Collapsed;
        }

        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            // With no subscriber the click has no effect.
            Cancelled?.Invoke(this, EventArgs.Empty);
        }
    }
}
