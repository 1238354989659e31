using MahApps.Metro.Controls.Dialogs;

namespace PelroVan.WPF.Controls.CustomDialogs
{
    /// <summary>
    /// Lets the user pick one string; the pick is accepted as soon as it is clicked.
    /// </summary>
    public partial class AskForSimpleSelectionDialog : CustomDialog
    {
        public AskForSimpleSelectionDialog(string title, string message, List<string> selectableItems)
        {
            InitializeComponent();
            Title = title;

            var vm = Selection_View.ViewModel;
            // A blank message keeps the view model's own prompt.
            if (!string.IsNullOrWhiteSpace(message)) vm.DialogDescription = message;
            vm.SetSelectableItemsCommand.Execute(selectableItems);
            vm.InputAccepted += (_, e) => InputAccepted?.Invoke(this, e);
            vm.InputCancelled += (_, e) => InputCancelled?.Invoke(this, e);
        }

        public event EventHandler<string> InputAccepted;

        public event EventHandler InputCancelled;
    }
}
