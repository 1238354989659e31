/*
 * A MahApps custom dialog that lets the user pick a macro trigger from a list given to the
 * constructor. The list is stored until Loaded, then handed to the inner view's view model through
 * SetAvailableTriggerCommand. The view model's accept and cancel events are re-raised as the
 * dialog's own InputAccepted and InputCancelled, with the dialog as sender. These handlers are
 * attached on Loaded and removed on Unloaded. The Return and Escape keys run the view model's
 * accept or cancel command, chosen by the focus setting.
 */
using MahApps.Metro.Controls.Dialogs;
using PelroVan.WPF.ViewModels;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;

namespace PelroVan.WPF.Controls.CustomDialogs
{
    /// <summary>
    /// Interaction logic for SelectMacroTriggerDialog.xaml
    /// </summary>
    public partial class SelectMacroTriggerDialog : CustomDialog
    {
        /// <summary>
        /// Held by reference until Loaded passes it to the view model.
        /// </summary>
        private readonly List<string> _AvailableTrigger;
        /// <summary>
        /// Decides which command Return runs and which button SetButtonFocus highlights.
        /// </summary>
        private SelectMacroTriggerDialogButtonFocus _ButtonFocus;

        /// <summary>
        /// Style given to the focused button; the constructor binds it as a dynamic resource, so it
        /// follows theme changes.
        /// </summary>
        public static readonly DependencyProperty AccentedButtonStyleProperty = DependencyProperty.Register("AccentedButtonStyle", typeof(Style), typeof(SelectMacroTriggerDialog), new PropertyMetadata(default(Style), AccentedButtonStylePropertyChanged));

        public Style AccentedButtonStyle
        {
            get => (Style)GetValue(AccentedButtonStyleProperty);
            set => SetValue(AccentedButtonStyleProperty, value);
        }

        private static void AccentedButtonStylePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is SelectMacroTriggerDialog view && e.NewValue is Style newButtonStyle)
            {
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SelectMacroTriggerDialog"/> class.
        /// </summary>
        public SelectMacroTriggerDialog(List<string> availableTrigger, SelectMacroTriggerDialogButtonFocus focus = SelectMacroTriggerDialogButtonFocus.Send)
        {
            InitializeComponent();
            _AvailableTrigger = availableTrigger;
            _ButtonFocus = focus;
            Title = "Select trigger";
            // Acts like a DynamicResource binding, so the style can still be null if the MahApps
            // resource is not found.
            SetResourceReference(AccentedButtonStyleProperty, "MahApps.Styles.Button.Dialogs.Accent");
        }

        /// <summary>
        /// Occurs when input is accepted in the dialog.
        /// </summary>
        public event EventHandler<string> InputAccepted;

        /// <summary>
        /// Occurs when the input is cancelled in the dialog.
        /// </summary>
        public event EventHandler InputCancelled;

        /// <summary>
        /// Gets the view model of the dialog.
        /// </summary>
        public SelectMacroTriggerViewModel ViewModel => (SelectMacroTriggerViewModel)SelectMacroTrigger_View.DataContext;

        #region Events

        private void CustomDialog_KeyUp(object sender, KeyEventArgs e)
        {
            // The view model is the inner view's DataContext; until one is set, key presses are
            // ignored.
            SelectMacroTriggerViewModel vm = ViewModel;
            if (vm is null)
                return;

            if (e.Key == Key.Return || e.Key == Key.Escape)
            {
                ICommand preferredButtonCommand = null;

                switch (e.Key)
                {
                    case Key.Return:
                        // Return follows the focus setting: Send accepts and Cancel cancels, while
                        // Escape always cancels; any other focus value leaves the command null and
                        // nothing runs.
                        switch (_ButtonFocus)
                        {
                            case SelectMacroTriggerDialogButtonFocus.Send: { preferredButtonCommand = vm.AcceptInputCommand; break; }
                            case SelectMacroTriggerDialogButtonFocus.Cancel: { preferredButtonCommand = vm.CancelInputCommand; break; }
                        }
                        break;

                    case Key.Escape: { preferredButtonCommand = vm.CancelInputCommand; break; }
                }

                //Execute the specific preferredButtonCommand (accept or cancel)
                if(!(preferredButtonCommand is null))
                {
                    // Honouring CanExecute keeps Return from accepting while the view model
                    // disallows it.
                    if (preferredButtonCommand.CanExecute(null))
                        preferredButtonCommand.Execute(null);
                }
            }
        }

        private void Control_Loaded(object sender, RoutedEventArgs e)
        {
            SelectMacroTriggerViewModel vm = ViewModel;

            if (vm is null)
                return;

            // Runs on every Loaded, so each reload re-sends the same trigger list.
            if (vm.SetAvailableTriggerCommand.CanExecute(_AvailableTrigger))
                vm.SetAvailableTriggerCommand.Execute(_AvailableTrigger);

            // Add handler to notify us when viewmodel wants to accept or cancel dialog
            vm.InputAccepted += Vm_InputAccepted;
            // Paired with the removal in Control_Unloaded, so handlers do not stack when the
            // dialog is loaded again.
            vm.InputCancelled += Vm_InputCancelled;

            // Focus highlighting is skipped when the accent style could not be resolved.
            if (AccentedButtonStyle is not null)
                SelectMacroTrigger_View.SetButtonFocus(_ButtonFocus, AccentedButtonStyle);

        }

        private void Control_Unloaded(object sender, RoutedEventArgs e)
        {
            SelectMacroTriggerViewModel vm = ViewModel;

            if (vm is null)
                return;

            //Remove handler when unloading the view.
            vm.InputAccepted -= Vm_InputAccepted;
            vm.InputCancelled -= Vm_InputCancelled;
        }

        private void Vm_InputAccepted(object sender, string e)
        {
            // Passes the accepted string through unchanged, with this dialog as sender instead of
            // the view model.
            InputAccepted?.Invoke(this, e);
        }

        private void Vm_InputCancelled(object sender, EventArgs e)
        {
            InputCancelled?.Invoke(this, e);
        }

        #endregion Events

    }
}
