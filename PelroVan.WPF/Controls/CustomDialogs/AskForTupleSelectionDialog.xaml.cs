using MahApps.Metro.Controls.Dialogs;
using PelroVan.WPF.ViewModels;

namespace PelroVan.WPF.Controls.CustomDialogs
{
    /// <summary>
    /// Lets the user pick value and description pairs, shown by their description; the picks
    /// come back through InputAccepted.
    /// </summary>
    public partial class AskForTupleSelectionDialog : CustomDialog
    {
        public AskForTupleSelectionDialog(string title, string message,
            List<(string value, string description)> selectableItems, bool multipleChoicesAllowed = false)
        {
            InitializeComponent();
            Title = title;
            Message_TextBlock.Text = message;

            var vm = Selection_View.ViewModel;
            vm.AllowMultiSelection = multipleChoicesAllowed;
            // The view model hands the key back as the value and the value as the description.
            vm.SetSelectableItemsCommand.Execute(selectableItems
                .Select(x => new StringStringKeyValue { Key = x.value, Value = x.description })
                .ToList());
            vm.InputAccepted += (_, e) => InputAccepted?.Invoke(this, e);
            vm.InputCancelled += (_, e) => InputCancelled?.Invoke(this, e);
        }

        public event EventHandler<List<(string value, string description)>> InputAccepted;

        public event EventHandler InputCancelled;
    }
}
