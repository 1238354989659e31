using MahApps.Metro.Controls.Dialogs;

namespace PelroVan.WPF.Controls.CustomDialogs
{
    /// <summary>
    /// Lets the user pick one or, where allowed, several strings; the picks come back through
    /// InputAccepted.
    /// </summary>
    public partial class AskForSelectionDialog : CustomDialog
    {
        public AskForSelectionDialog(string title, string message, List<string> selectableItems,
            List<string>? preselectedItems = null, bool multipleChoicesAllowed = false)
        {
            InitializeComponent();
            Title = title;
            Message_TextBlock.Text = message;

            var vm = Selection_View.ViewModel;
            vm.AllowMultiSelection = multipleChoicesAllowed;
            vm.SetSelectableItemsCommand.Execute(selectableItems);
            vm.SetSelectedItemsCommand.Execute(preselectedItems);
            // The view model lives as long as this dialog, so the handlers need no removal.
            vm.InputAccepted += (_, e) => InputAccepted?.Invoke(this, e);
            vm.InputCancelled += (_, e) => InputCancelled?.Invoke(this, e);
        }

        public event EventHandler<List<string>> InputAccepted;

        public event EventHandler InputCancelled;
    }
}
