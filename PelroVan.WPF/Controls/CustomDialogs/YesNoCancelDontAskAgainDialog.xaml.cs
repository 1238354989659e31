/*
 * Shows a title, a message and Yes, No and Cancel buttons, and reports the clicked button through
 * DialogResultSelected with the matching result. The don't-ask-again checkbox is collapsed unless
 * the constructor asks for it. IconKind and DontAskMeAgain are dependency properties, so the
 * dialog's XAML can bind to them. The button focus passed to the constructor is kept until the
 * Loaded handler runs. There the chosen button becomes the default button and takes focus.
 */
using MahApps.Metro.Controls.Dialogs;
using MahApps.Metro.IconPacks;
using SiMon_Common.Enums;
using SiMon_Common.Messages.Async;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Controls.CustomDialogs
{
    /// <summary>
    /// Asks a yes, no or cancel question, optionally offering "don't ask me again". The answer
    /// comes back through DialogResultSelected; DontAskMeAgain holds the checkbox.
    /// </summary>
    public partial class YesNoCancelDontAskAgainDialog : CustomDialog
    {
        public static readonly DependencyProperty IconKindProperty = DependencyProperty.Register(
            nameof(IconKind), typeof(PackIconForkAwesomeKind), typeof(YesNoCancelDontAskAgainDialog),
            new PropertyMetadata(default(PackIconForkAwesomeKind)));

        public static readonly DependencyProperty DontAskMeAgainProperty = DependencyProperty.Register(
            nameof(DontAskMeAgain), typeof(bool), typeof(YesNoCancelDontAskAgainDialog), new PropertyMetadata(false));

        /// <summary>
        /// Read only in Control_Loaded, where it picks the button that gets focus and the default
        /// role.
        /// </summary>
        private readonly YesNoCancelDialogButtonFocus _ButtonFocus;

        public YesNoCancelDontAskAgainDialog(string title, string message, YesNoCancelDialogButtonFocus buttonFocus, bool showDontAskMeAgain)
        {
            InitializeComponent();
            Title = title;
            Message_TextBlock.Text = message;
            _ButtonFocus = buttonFocus;
            // Collapsed rather than hidden, so an unoffered checkbox takes up no room in the
            // layout.
            DontAskMeAgain_CheckBox.Visibility = showDontAskMeAgain ? Visibility.Visible : Visibility.Collapsed;
        }

        public event EventHandler<YesNoCancelDialogResult> DialogResultSelected;

        public PackIconForkAwesomeKind IconKind
        {
            get => (PackIconForkAwesomeKind)GetValue(IconKindProperty);
            set => SetValue(IconKindProperty, value);
        }

        public bool DontAskMeAgain
        {
            get => (bool)GetValue(DontAskMeAgainProperty);
            set => SetValue(DontAskMeAgainProperty, value);
        }

        /// <summary>
        /// The focused button is also the one Enter presses.
        /// </summary>
        private void Control_Loaded(object sender, RoutedEventArgs e)
        {
            // Any value other than Yes makes No the default, Cancel included, so Cancel is never
            // the default button.
            Button focused = _ButtonFocus == YesNoCancelDialogButtonFocus.Yes ? Yes_Button : No_Button;
            focused.IsDefault = true;
            focused.Focus();
        }

        /// <summary>
        /// Each click only raises the event; the dialog does not close itself, and all three
        /// handlers behave the same way.
        /// </summary>
        private void Yes_Click(object sender, RoutedEventArgs e) => DialogResultSelected?.Invoke(this, YesNoCancelDialogResult.Yes);

        private void No_Click(object sender, RoutedEventArgs e) => DialogResultSelected?.Invoke(this, YesNoCancelDialogResult.No);

        private void Cancel_Click(object sender, RoutedEventArgs e) => DialogResultSelected?.Invoke(this, YesNoCancelDialogResult.Cancel);
    }
}
