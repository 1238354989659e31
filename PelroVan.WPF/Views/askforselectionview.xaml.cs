/*
 * Lets a user move string values between a list of choices and a list of chosen values by
 * double-clicking, passing each double-click to a command on a view model the control creates for
 * itself.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using PelroVan.WPF.ViewModels;

namespace PelroVan.WPF.Views;

/// <summary>
/// Interaktionslogik für AskForSelectionView.xaml
/// </summary>
public partial class AskForSelectionView : UserControl
{
    public AskForSelectionView()
    {
        InitializeComponent();

        DataContext = new AskForSelectionViewModel();
    }

    /// <summary>
    /// Casts the data context on each read, so it throws if the context is replaced by an object of
    /// another type.
    /// </summary>
    public AskForSelectionViewModel ViewModel => (AskForSelectionViewModel)DataContext;


    private async void SelectableItems_ListView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
        if (sender is not ListView listview) return;
        // Double-clicks with no selection, or on an item that is not a string, do nothing.
        if (listview.SelectedItem is not string selectedValue) return;

        var command = ViewModel.AddOrUpdateSelectionCommand;
        if(command.CanExecute(selectedValue)) await command.ExecuteAsync(selectedValue);
    }

    private async void SelectedItems_ListView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
        if (sender is not ListView listview) return;
        if (listview.SelectedItem is not string selectedValue) return;

        var command = ViewModel.RemoveFromSelectionCommand;
        if (command.CanExecute(selectedValue)) await command.ExecuteAsync(selectedValue);
    }
}
