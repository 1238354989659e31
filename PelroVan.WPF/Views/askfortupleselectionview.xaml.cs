/*
 * Works like the string selection view but on key/value pairs: a double-click adds or removes one
 * pair through view-model commands, and a button appends every pair highlighted in the selectable
 * list to the chosen ones.
 */
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using PelroVan.WPF.ViewModels;

namespace PelroVan.WPF.Views;

/// <summary>
/// Interaktionslogik für AskForTupleSelectionView.xaml
/// </summary>
public partial class AskForTupleSelectionView : UserControl
{
    public AskForTupleSelectionView()
    {
        InitializeComponent();

        DataContext = new AskForTupleSelectionViewModel();
    }

    public AskForTupleSelectionViewModel ViewModel => (AskForTupleSelectionViewModel)DataContext;


    private async void SelectableItems_ListView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
        if (sender is not ListView listview) return;
        // Only StringStringKeyValue items are passed to the command; anything else is ignored.
        if (listview.SelectedItem is not StringStringKeyValue selectedValue) return;

        var command = ViewModel.AddOrUpdateSelectionCommand;
        if (command.CanExecute(selectedValue)) await command.ExecuteAsync(selectedValue);
    }

    private async void SelectedItems_ListView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
        if (sender is not ListView listview) return;
        if (listview.SelectedItem is not StringStringKeyValue selectedValue) return;

        var command = ViewModel.RemoveFromSelectionCommand;
        if (command.CanExecute(selectedValue)) await command.ExecuteAsync(selectedValue);
    }

    private void Button_Click(object sender, RoutedEventArgs e)
    {
        // Builds the new selection from a copy, so the view model's list is replaced rather than
        // changed in place. Nothing checks for duplicates: with 2 chosen pairs and 3 highlighted
        // pairs, even overlapping ones, the result holds 5.
        var newValue = ViewModel.SelectedItems.ToList();
        foreach (var item in SelectableItems_ListView.SelectedItems)
        {
            if(item is not StringStringKeyValue selectedValue) continue;

            newValue.Add(selectedValue);
        }

        ViewModel.SelectedItems = newValue.ToList();
    }
}
