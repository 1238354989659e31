/*
 * Code-behind that accepts the dialog as soon as a string item is selected, passing that item to
 * the view model's accept command.
 */
using PelroVan.WPF.ViewModels;
using System.Windows.Controls;

namespace PelroVan.WPF.Views
{
    /// <summary>
    /// Interaction logic for AskForSimpleSelectionView.xaml
    /// </summary>
    public partial class AskForSimpleSelectionView : UserControl
    {
        public AskForSimpleSelectionView()
        {
            InitializeComponent();
            DataContext = new AskForSimpleSelectionViewModel();
        }
        public AskForSimpleSelectionViewModel ViewModel => (AskForSimpleSelectionViewModel)DataContext;
        private void SelectableItems_ListView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // SelectionChanged also fires when the selection is cleared, and this check keeps that
            // case from triggering acceptance.
            if (SelectableItems_ListView.SelectedItem is not PelroVan.WPF.Models.SelectableStringItem selectedItem)
                return;

            var command = ViewModel.AcceptInputCommand;
            if (command.CanExecute(selectedItem))
                command.Execute(selectedItem);
        }
    }
}
