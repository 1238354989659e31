/*
 * Backs a numeric password entry dialog whose digits come from on-screen buttons bound to the
 * commands or from keyboard presses routed through DoKeyPress, and build up CurrentPasswordInput.
 * DoKeyPress asks GetNumpadAction to translate a key into a command plus an optional digit, then
 * executes that command, so keyboard and button input share the same AddNumber, RemoveLastInput,
 * AcceptInput and CancelInput logic. Accepting either raises InputAccepted with the entered text
 * or, when verification is on and fails, keeps the input and may show a toast. Cancelling raises
 * InputCancelled, and neither event clears the input.
 */
using System;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using System.Windows.Input;

using PelroVan.WPF.Interfaces;
using PelroVan.WPF.Models;

using PelroVan.WPF.Enums;
using SiMon_Common.Enums;

namespace PelroVan.WPF.ViewModels
{
    public partial class NumpadPasswordViewModel : ObservableObject, IDialogViewModel<string>
    {

        [ObservableProperty]
        private bool _HideInput = true;
        
        [ObservableProperty]
        private string _CurrentPasswordInput = "";
        
        [ObservableProperty]
        private bool _VerifyInput;

        /// <summary>
        /// Called with the current input only when VerifyInput is true; returning false blocks
        /// InputAccepted.
        /// </summary>
        [ObservableProperty]
        private Func<string, bool> _VertificationFunction;

        [ObservableProperty]
        private bool _ShowPasswordIncorrectMessage;

        [ObservableProperty]
        private string _PasswordIncorrectMessage;

        [ObservableProperty]
        private bool _IsToastVisible;

        [ObservableProperty]
        private string _ToastMessage = "";

        public event EventHandler<string> InputAccepted;
        public event EventHandler InputCancelled;

        /// <summary>
        /// Each property read builds a new command instance; GetNumpadAction hands these to
        /// DoKeyPress, which executes them directly.
        /// </summary>
        public ICommand AddNumberCommand => new RelayCommand<string>(AddNumber, (_) => true);
        public ICommand RemoveLastInputCommand => new RelayCommand(RemoveLastInput, () => true);
        public ICommand AcceptInputCommand => new RelayCommand(AcceptInput, () => true);
        public ICommand CancelInputCommand => new RelayCommand(CancelInput, () => true);

        private void AddNumber(string numberString)
        {
            // Input is capped at 10 characters, and further digits are ignored silently rather
            // than replacing anything.
            if (CurrentPasswordInput.Length >= 10) return;

            CurrentPasswordInput += numberString;
        }

        private void RemoveLastInput()
        {
            if (CurrentPasswordInput.Length == 0) return;
            // Drops the last character with a range, for example "4821" becomes "482"; on empty
            // input nothing changes.
            CurrentPasswordInput = CurrentPasswordInput[..^1];
        }

        /// <summary>
        /// Checks the entered password and invokes InputAccepted if it is valid
        /// </summary>
        private void AcceptInput()
        {
            // With VerifyInput false any input is accepted, including an empty string; when
            // verification fails the input stays as typed and no event is raised.
            if (VerifyInput && !VertificationFunction.Invoke(CurrentPasswordInput))
            {
                // The failure is silent unless ShowPasswordIncorrectMessage is set.
                if (ShowPasswordIncorrectMessage)
                    ShowToast(PasswordIncorrectMessage);
            }
            else
                InputAccepted?.Invoke(this, CurrentPasswordInput);
        }

        /// <summary>
        /// Invokes InputCancelled indicating that the user has chosen to quit
        /// </summary>
        private void CancelInput() { InputCancelled?.Invoke(this, EventArgs.Empty); }

        public void DoKeyPress(Key InputKey, ModifierKeys ModifierKey)
        {
            // Keyboard input is mapped first and then executed through the same commands the
            // buttons use, so limits such as the 10-character cap apply to both.
            NumpadPasswordResult action = GetNumpadAction(InputKey, ModifierKey);
            if (action == null) return;
            if (action.ResultType == PasswordNumpadResultType.None) return;

            switch (action.ResultType)
            {
                case PasswordNumpadResultType.Number:
                    if (action.ResultCommand == null) return;
                    // Value holds the digit as an int and is turned back into text for AddNumber,
                    // for example NumPad7 gives 7 and appends "7".
                    action.ResultCommand.Execute(action.Value.ToString());
                    break;
                case PasswordNumpadResultType.Command:
                    if (action.ResultCommand == null) return;
                    // Cancel, accept and backspace take no parameter.
                    action.ResultCommand.Execute(null);
                    break;
                case PasswordNumpadResultType.None:
                    break;
                default:
                    break;
            }
        }

        public NumpadPasswordResult GetNumpadAction(Key InputKey, ModifierKeys PressedModifiers)
        {
            NumpadPasswordResult result = new NumpadPasswordResult();

            // Any held modifier returns the result untouched, so Shift+D1 or Ctrl+Enter do
            // nothing.
            if (PressedModifiers != ModifierKeys.None) return result;

            //First check the key pressed
            int InputNumber = 0;
            // Top-row digits and numeric keypad digits map to the same value; only the digit cases
            // fall through to the code after the switch.
            switch (InputKey)
            {
                case Key.D0:
                    InputNumber = 0;
                    break;
                case Key.D1:
                    InputNumber = 1;
                    break;
                case Key.D2:
                    InputNumber = 2;
                    break;
                case Key.D3:
                    InputNumber = 3;
                    break;
                case Key.D4:
                    InputNumber = 4;
                    break;
                case Key.D5:
                    InputNumber = 5;
                    break;
                case Key.D6:
                    InputNumber = 6;
                    break;
                case Key.D7:
                    InputNumber = 7;
                    break;
                case Key.D8:
                    InputNumber = 8;
                    break;
                case Key.D9:
                    InputNumber = 9;
                    break;
                case Key.NumPad0:
                    InputNumber = 0;
                    break;
                case Key.NumPad1:
                    InputNumber = 1;
                    break;
                case Key.NumPad2:
                    InputNumber = 2;
                    break;
                case Key.NumPad3:
                    InputNumber = 3;
                    break;
                case Key.NumPad4:
                    InputNumber = 4;
                    break;
                case Key.NumPad5:
                    InputNumber = 5;
                    break;
                case Key.NumPad6:
                    InputNumber = 6;
                    break;
                case Key.NumPad7:
                    InputNumber = 7;
                    break;
                case Key.NumPad8:
                    InputNumber = 8;
                    break;
                case Key.NumPad9:
                    InputNumber = 9;
                    break;
                case Key.Escape:
                    result.ResultCommand = CancelInputCommand;
                    result.ResultType = PasswordNumpadResultType.Command;
                    return result;
                case Key.Enter:
                    result.ResultCommand = AcceptInputCommand;
                    result.ResultType = PasswordNumpadResultType.Command;
                    return result;
                case Key.Back:
                    result.ResultCommand = RemoveLastInputCommand;
                    result.ResultType = PasswordNumpadResultType.Command;
                    return result;
                default:
                    // Every other key returns the result untouched, which DoKeyPress ignores.
                    return result;
            }

            result.Value = InputNumber;
            result.ResultType = PasswordNumpadResultType.Number;
            result.ResultCommand = AddNumberCommand;

            return result;
        }

        /// <summary>
        /// Only sets the toast visible; nothing here hides it again.
        /// </summary>
        private void ShowToast(string message)
        {
            ToastMessage = message;
            IsToastVisible = true;
        }
    }
}
