/*
 * Code-behind that maps double-clicks onto view-model commands: in the selectable list a
 * double-click adds the item, then confirms the dialog when only one item may be chosen; in the
 * selected list it removes the item.
 */
using SiMon_Common.Models;
using PelroVan.WPF.ViewModels;
using System.Windows.Controls;
using System.Windows.Input;

namespace PelroVan.WPF.Views
{
    /// <summary>
    /// Interaction logic for AskForGenericSelectionView.xaml
    /// </summary>
    public partial class AskForGenericSelectionView : UserControl
    {
        public AskForGenericSelectionView()
        {
            InitializeComponent();
            // The view creates its own view model, and the ViewModel property below relies on
            // DataContext keeping this type.
            DataContext = new AskForGenericSelectionViewModel();
        }

        /// <summary>
        /// A hard cast, so replacing DataContext with another type makes this throw
        /// InvalidCastException.
        /// </summary>
        public AskForGenericSelectionViewModel ViewModel => (AskForGenericSelectionViewModel)DataContext;

        private async void SelectableItems_ListView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Nothing happens when no GenericDialogSelectable is selected, for example after a
            // double-click on empty space.
            if (sender is not ListView listView ||
                listView.SelectedItem is not GenericDialogSelectable selectedValue)
                return;

            // Step 1: add or update the item in the selection
            var addCommand = ViewModel.AddOrUpdateSelectionCommand;
            // Because this is awaited, the accept step below runs only after the add has finished.
            if (addCommand.CanExecute(selectedValue))
                await addCommand.ExecuteAsync(selectedValue);

            // Step 2: if single-selection, confirm the dialog
            if (!ViewModel.AllowMultiSelection)
            {
                var acceptCommand = ViewModel.AcceptInputCommand;
                if (acceptCommand.CanExecute(selectedValue))
                    acceptCommand.Execute(selectedValue);
            }
        }

        private async void SelectedItems_ListView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (sender is not ListView listView ||
                listView.SelectedItem is not GenericDialogSelectable selectedValue)
                return;

            var removeCommand = ViewModel.RemoveFromSelectionCommand;
            if (removeCommand.CanExecute(selectedValue))
                await removeCommand.ExecuteAsync(selectedValue);
        }
    }
}
