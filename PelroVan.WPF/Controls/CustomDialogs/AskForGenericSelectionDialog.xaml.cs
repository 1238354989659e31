/*
 * Sets up the embedded selection view's view model from the constructor arguments, then forwards
 * its accept and cancel events as this dialog's own events. The dialog replaces the view model as
 * sender, so listeners only need a handle on the dialog.
 */
using MahApps.Metro.Controls.Dialogs;
using SiMon_Common.Models;
using System.Collections.ObjectModel;

namespace PelroVan.WPF.Controls.CustomDialogs
{
    /// <summary>
    /// Lets the user pick one or, where allowed, several GenericDialogSelectable items; the picks
    /// come back through InputAccepted.
    /// </summary>
    public partial class AskForGenericSelectionDialog : CustomDialog
    {
        public AskForGenericSelectionDialog(ObservableCollection<GenericDialogSelectable> selectableItems,
            string title, string message, ObservableCollection<GenericDialogSelectable>? preselectedItems = null,
            bool multipleChoicesAllowed = false)
        {
            InitializeComponent();
            Title = title;
            Message_TextBlock.Text = message;

            var vm = Selection_View.ViewModel;
            vm.AllowMultiSelection = multipleChoicesAllowed;
            vm.SetSelectableItemsCommand.Execute(selectableItems);
            // The preselection is passed to the command as given, so a null preselected list
            // reaches it as null.
            vm.SetSelectedItemsCommand.Execute(preselectedItems);
            // With no subscriber on the dialog event, an accept or cancel from the view model is
            // dropped.
            vm.InputAccepted += (_, e) => InputAccepted?.Invoke(this, e);
            vm.InputCancelled += (_, e) => InputCancelled?.Invoke(this, e);
        }

        public event EventHandler<ObservableCollection<GenericDialogSelectable>> InputAccepted;

        public event EventHandler InputCancelled;
    }
}
