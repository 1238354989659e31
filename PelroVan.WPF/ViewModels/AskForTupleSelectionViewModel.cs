/*
 * Backs a dialog that lets the user pick key/value pairs from a list and returns them as string
 * tuples. Two collection views wrap the SelectableItems and SelectedItems lists, and the
 * selectable view's filter hides items that are already selected or whose key and value both fail
 * to contain StringFilter. The add, remove and set commands change the lists in place, then
 * refresh both views and recompute HasSelectedItems. AcceptInput raises InputAccepted with the
 * current selection, and CancelInput raises InputCancelled.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using PelroVan.WPF.Interfaces;
using SiMon_Common.Interfaces;
using PelroVan.WPF.Helper;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;

namespace PelroVan.WPF.ViewModels
{
    /// <summary>
    /// Dialog view model whose result is the list of selected (key, value) pairs.
    /// </summary>
    public class AskForTupleSelectionViewModel : ObservableObject, IDialogViewModel<List<(string, string)>>
    {
        /// <summary>
        /// Carries the selection as (Key, Value) string tuples in the order the items sit in
        /// SelectedItems.
        /// </summary>
        public event EventHandler<List<(string,string)>> InputAccepted;
        public event EventHandler InputCancelled;

        #region COMMANDS

        /// <summary>
        /// Each read of a command property builds a new command, and every command can always
        /// execute; the parameter must be a list of StringStringKeyValue or null.
        /// </summary>
        public IAsyncRelayCommand SetSelectableItemsCommand
        {
            get => new AsyncRelayCommand<List<StringStringKeyValue>>(SetSelectableItems, x => true);
        }

        public IAsyncRelayCommand SetSelectedItemsCommand
        {
            get => new AsyncRelayCommand<List<StringStringKeyValue>>(SetSelectedItems, x => true);
        }

        public IAsyncRelayCommand AddOrUpdateSelectionCommand
        {
            get => new AsyncRelayCommand<StringStringKeyValue>(AddOrUpdateSelection, x => true);
        }

        public IAsyncRelayCommand RemoveFromSelectionCommand
        {
            get => new AsyncRelayCommand<StringStringKeyValue>(RemoveFromSelection, x => true);
        }

        public System.Windows.Input.ICommand AcceptInputCommand
        {
            get => new RelayCommand(AcceptInput, () => true);
        }

        public System.Windows.Input.ICommand CancelInputCommand
        {
            get => new RelayCommand(CancelInput, () => true);
        }

        #endregion COMMANDS

        #region PROPERTIES

        private ICollectionView _SelectableItemsView;
        private ICollectionView _SelectedItemsView;
        private List<StringStringKeyValue> _SelectableItems = new List<StringStringKeyValue>();
        private List<StringStringKeyValue> _SelectedItems = new List<StringStringKeyValue>();
        private bool _HasSelectedItems;
        private bool _AllowMultiSelection;
        /// <summary>
        /// Starts empty so the filter lets every unselected item through until text is typed.
        /// </summary>
        private string _StringFilter = "";

        public AskForTupleSelectionViewModel()
        {
            // Both views wrap these list instances; the lists are changed in place, and a new
            // SelectedItems list (the view's Add button assigns one) gets a view of its own below.
            SelectableItemsView = CollectionViewSource.GetDefaultView(SelectableItems);
            SelectableItemsView.Filter = SelectableItemsFilter;
            SelectedItemsView = CollectionViewSource.GetDefaultView(SelectedItems);
            this.PropertyChanged += AskForTupleSelectionViewModel_PropertyChanged;

        }

        /// <summary>
        /// Rebuilds view state after property changes. The filter reads both StringFilter and
        /// SelectedItems, so a change to either needs the selectable view to be re-filtered.
        /// </summary>
        private void AskForTupleSelectionViewModel_PropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName.Equals("StringFilter")) 
            {
                SelectableItemsView.Refresh();
            }
            else if (e.PropertyName.Equals(nameof(SelectedItems)))
            {
                // A replaced SelectedItems is a different list instance, so the old default view
                // would keep showing the old list.
                SelectedItemsView = CollectionViewSource.GetDefaultView(SelectedItems);
                SelectableItemsView.Refresh();
            }
        }

        public List<StringStringKeyValue> SelectableItems
        {
            get => _SelectableItems;
            set => SetProperty(ref _SelectableItems, value);
        }

        public List<StringStringKeyValue> SelectedItems
        {
            get => _SelectedItems;
            set => SetProperty(ref _SelectedItems, value);
        }

        public ICollectionView SelectableItemsView
        {
            get => _SelectableItemsView;
            set => SetProperty(ref _SelectableItemsView, value);
        }

        public ICollectionView SelectedItemsView
        {
            get => _SelectedItemsView;
            set => SetProperty(ref _SelectedItemsView, value);
        }

        public bool HasSelectedItems
        {
            get => _HasSelectedItems;
            set => SetProperty(ref _HasSelectedItems, value);
        }

        public bool AllowMultiSelection
        {
            get => _AllowMultiSelection;
            set => SetProperty(ref _AllowMultiSelection, value);
        }

        public string StringFilter
        {
            get => _StringFilter;
            set => SetProperty(ref _StringFilter, value);
        }


        #endregion PROPERTIES

        #region FUNCTIONS

        /// <summary>
        /// Clears and refills the existing list instead of assigning a new one, so the view built
        /// in the constructor keeps wrapping it; a null argument leaves the current items
        /// untouched.
        /// </summary>
        private async Task SetSelectableItems(List<StringStringKeyValue>? items)
        {
            if (items is null) return;
            SelectableItems.Clear();
            SelectableItems.AddRange(items);
            SelectableItemsView?.Refresh();
            await Task.CompletedTask;
        }

        private async Task SetSelectedItems(List<StringStringKeyValue>? items)
        {
            if (items is null) return;
            // Appends to whatever is already selected, then refreshes the selectable view so the
            // added items drop out of it.
            SelectedItems.AddRange(items);
            SelectedItemsView?.Refresh();
            SelectableItemsView?.Refresh();
            HasSelectedItems = SelectedItems.Count > 0;
            await Task.CompletedTask;
        }

        /// <summary>
        /// Membership is checked through the item type's equality. With AllowMultiSelection false
        /// and selection [A], adding B clears the list and leaves [B], while adding A again returns
        /// before anything changes.
        /// </summary>
        private async Task AddOrUpdateSelection(StringStringKeyValue? item)
        {
            if (item is null) return;
            if (SelectedItems.Contains(item)) return;
            if (!AllowMultiSelection)
                SelectedItems.Clear();

            SelectedItems.Add(item);
            SelectedItemsView.Refresh();
            SelectableItemsView.Refresh();
            HasSelectedItems = SelectedItems.Count > 0;
            await Task.CompletedTask;
        }
        
        /// <summary>
        /// Refreshing the selectable view after removal makes the item reappear there if it matches
        /// the current filter.
        /// </summary>
        private async Task RemoveFromSelection(StringStringKeyValue? item)
        {
            if (item is null) return;
            if (!SelectedItems.Contains(item)) return;
            SelectedItems.Remove(item);
            SelectedItemsView.Refresh();
            SelectableItemsView.Refresh();
            HasSelectedItems = SelectedItems.Count > 0;
            await Task.CompletedTask;
        }

        /// <summary>
        /// Decides whether an item is shown in the selectable view; objects of any other type are
        /// always shown.
        /// </summary>
        private bool SelectableItemsFilter(object item)
        {
            string myFilter = StringFilter;
            StringStringKeyValue? myItemAsStringTypeKeys = item as StringStringKeyValue;
            if (myItemAsStringTypeKeys is null) return true;
            // Runs before the blank-filter check so that selected items stay hidden even when no
            // filter text is set.
            if (SelectedItems.Contains(myItemAsStringTypeKeys)) return false;
            if (string.IsNullOrWhiteSpace(myFilter)) return true;
            // Matches a substring of either field, ignoring case: the filter "ab" keeps an item
            // with key "xAB1" whatever its value.
            return myItemAsStringTypeKeys.Key.Contains(myFilter, StringComparison.OrdinalIgnoreCase) || myItemAsStringTypeKeys.Value.Contains(myFilter, StringComparison.OrdinalIgnoreCase);
        }

        private void AcceptInput()
        {
            // Copies the selection into plain tuples in list order, so listeners do not get the
            // view model's own list.
            List<(string, string)> myStringStringTypes = SelectedItems.Select(x => (x.Key.ToString(), x.Value.ToString())).ToList();
            InputAccepted?.Invoke(this, myStringStringTypes);
        }

        private void CancelInput()
        {
            InputCancelled?.Invoke(this, EventArgs.Empty);
        }

        #endregion FUNCTIONS
    }
}
