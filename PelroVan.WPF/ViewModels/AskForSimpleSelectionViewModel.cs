/*
 * Backs a pick-one dialog: a command fills an observable list from plain strings, and the accept
 * or cancel commands report the outcome through the events. Accepting passes back only the chosen
 * item's Item string.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using PelroVan.WPF.Models;
using PelroVan.WPF.Interfaces;
using SiMon_Common.Interfaces;
using System.Collections.ObjectModel;

namespace PelroVan.WPF.ViewModels;

/// <summary>
/// ViewModel for the AskForSimpleSelectionWindow modal dialog.
/// </summary>
public partial class AskForSimpleSelectionViewModel : ObservableObject, IDialogViewModel<string>
{
    #region Events

    /// <summary>Raised when the user accepts the selection with the chosen string value.</summary>
    public event EventHandler<string>? InputAccepted;

    /// <summary>Raised when the user cancels the dialog.</summary>
    public event EventHandler? InputCancelled;

    #endregion

    #region Observable Properties

    [ObservableProperty]
    private ObservableCollection<SelectableStringItem> _SelectableItems = new();

    [ObservableProperty]
    private string _DialogDescription = "Select an option";

    #endregion

    #region Commands

    [RelayCommand]
    private async Task SetSelectableItems(List<string>? items)
    {
        // A null list leaves the current items untouched, while an empty list clears them.
        if (items == null) return;

        SelectableItems.Clear();

        // Each string is wrapped with its 1-based position as text and its 0-based index; for
        // example, ["A","B"] gives "1"/0 and "2"/1.
        var transformedItems = items.Select((x, index) =>
            new SelectableStringItem(x, (index + 1).ToString(), false, index));

        foreach (var transformedItem in transformedItems)
        {
            SelectableItems.Add(transformedItem);
        }

        // The work is synchronous, so awaiting a completed task only satisfies the async
        // signature.
        await Task.CompletedTask;
    }

    [RelayCommand]
    private void AcceptInput(SelectableStringItem? item)
    {
        // With no selected item, no event is raised.
        if (item == null) return;
        InputAccepted?.Invoke(this, item.Item);
    }

    [RelayCommand]
    private void CancelInput()
    {
        InputCancelled?.Invoke(this, EventArgs.Empty);
    }

    #endregion
}
