/*
 * Wraps a NumpadPasswordViewModel as a MahApps dialog. The view model owns the entered digits and
 * the settings, and the dialog's properties only forward to it. The dialog re-raises the view
 * model's accept and cancel events with itself as sender. It redraws the input text block whenever
 * the view model reports a change to the input or to HideInput. Keyboard key-ups are handed to the
 * view model as key presses, so the keyboard and the on-screen keypad share one input path.
 */
using MahApps.Metro.Controls.Dialogs;
using PelroVan.WPF.ViewModels;
using System.ComponentModel;
using System.Windows.Input;

namespace PelroVan.WPF.Controls.CustomDialogs
{
    /// <summary>
    /// Asks for a numeric password on an on-screen keypad or the keyboard. The properties are set
    /// by the caller before the dialog is shown; the accepted password comes back through
    /// InputAccepted.
    /// </summary>
    public partial class NumpadPasswordDialog : CustomDialog
    {
        /// <summary>
        /// Created with the dialog and set as its DataContext, so the keypad bindings and the
        /// forwarded properties all act on this one instance.
        /// </summary>
        private readonly NumpadPasswordViewModel _ViewModel = new();

        public NumpadPasswordDialog()
        {
            InitializeComponent();
            DataContext = _ViewModel;

            _ViewModel.PropertyChanged += ViewModel_PropertyChanged;
            _ViewModel.InputAccepted += (_, e) => InputAccepted?.Invoke(this, e);
            _ViewModel.InputCancelled += (_, e) => InputCancelled?.Invoke(this, e);
            // Draws the starting input once, since the PropertyChanged handler only reacts to
            // later changes.
            ShowEnteredInput();
        }

        public event EventHandler<string> InputAccepted;

        public event EventHandler InputCancelled;

        /// <summary>
        /// Shows the digits as typed; otherwise each digit shows as a dot.
        /// </summary>
        public bool ShowInput
        {
            get => !_ViewModel.HideInput;
            set => _ViewModel.HideInput = !value;
        }

        public Func<string, bool> VertificationFunction
        {
            get => _ViewModel.VertificationFunction;
            set => _ViewModel.VertificationFunction = value;
        }

        public bool VerifyInput
        {
            get => _ViewModel.VerifyInput;
            set => _ViewModel.VerifyInput = value;
        }

        public bool ShowPasswordIncorrectMessage
        {
            get => _ViewModel.ShowPasswordIncorrectMessage;
            set => _ViewModel.ShowPasswordIncorrectMessage = value;
        }

        public string PasswordIncorrectMessage
        {
            get => _ViewModel.PasswordIncorrectMessage;
            set => _ViewModel.PasswordIncorrectMessage = value;
        }

        private void ViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only the input and HideInput affect the shown text; other property changes are
            // ignored.
            if (e.PropertyName is nameof(NumpadPasswordViewModel.CurrentPasswordInput) or nameof(NumpadPasswordViewModel.HideInput))
                ShowEnteredInput();
        }

        private void ShowEnteredInput()
        {
            string input = _ViewModel.CurrentPasswordInput;
            // Masked text keeps one dot per character, so the length stays visible: an input of
            // "1234" shows four dots.
            Input_TextBlock.Text = _ViewModel.HideInput ? new string('\u25CF', input.Length) : input;
        }

        private void CustomDialog_KeyUp(object sender, KeyEventArgs e)
        {
            // Key-up is used, so a held key that auto-repeats still counts once; the modifiers are
            // those down at the moment of release.
            _ViewModel.DoKeyPress(e.Key, Keyboard.Modifiers);
        }
    }
}
