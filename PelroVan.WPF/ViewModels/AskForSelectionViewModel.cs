using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using PelroVan.WPF.Interfaces;
using SiMon_Common.Interfaces;
using System.ComponentModel;
using System.Windows.Data;
using System.Windows.Input;

namespace PelroVan.WPF.ViewModels
{
	/// <summary>
	/// ViewModel for selecting multiple strings from a list of <see cref="SelectableItems"/>.
	/// </summary>
	public class AskForSelectionViewModel : ObservableObject, IDialogViewModel<List<string>>
	{
		#region Private Fields

		private ICollectionView _SelectableItemsView;
		private ICollectionView _SelectedItemsView;
		private bool _HasSelectedItems;
		private bool _AllowMultiSelection;
		private List<string> _SelectableItems = [];
		private List<string> _SelectedItems = [];
		private string _StringFilter = "";

		#endregion

		#region Construction

		/// <summary>
		/// Initializes a new instance of the <see cref="AskForSelectionViewModel"/> class.
		/// </summary>
		public AskForSelectionViewModel()
		{
			// Each view wraps the list instance that exists at construction, so the Set methods
			// change these lists in place rather than assigning new ones.
			SelectableItemsView = CollectionViewSource.GetDefaultView(SelectableItems);
			// List<string> raises no change notifications, so every change to the lists is
			// followed by an explicit Refresh that re-runs this filter and the sorting.
			SelectableItemsView.Filter = SelectableItemsFilter;
			// A SortDescription without a property name sorts the items by themselves, so the
			// strings show in ascending order.
			SelectableItemsView.SortDescriptions.Add(new SortDescription());
			SelectedItemsView = CollectionViewSource.GetDefaultView(SelectedItems);
			SelectedItemsView.SortDescriptions.Add(new SortDescription());
			PropertyChanged += AskForSelectionViewModel_PropertyChanged;
		}

		/// <summary>
		/// Handles property changes and updates views when filters change.
		/// </summary>
		private void AskForSelectionViewModel_PropertyChanged(object? sender, PropertyChangedEventArgs e)
		{
			if (!e.PropertyName.Equals("StringFilter"))
				return;

			// Refresh re-evaluates the filter for every item in SelectableItems.
			SelectableItemsView.Refresh();
		}

		#endregion

		#region Public Interface

		/// <summary>
		/// Raised when user confirms/selects input.
		/// </summary>
		public event EventHandler<List<string>> InputAccepted = null!;

		/// <summary>
		/// Raised when user cancels input.
		/// </summary>
		public event EventHandler InputCancelled = null!;

		/// <summary>
		/// Command that sets the selectable items.
		/// </summary>
		public IAsyncRelayCommand SetSelectableItemsCommand => new AsyncRelayCommand<List<string>>(SetSelectableItems, _ => true);

		/// <summary>
		/// Command that sets the selected items.
		/// </summary>
		public IAsyncRelayCommand SetSelectedItemsCommand => new AsyncRelayCommand<List<string>>(SetSelectedItems, _ => true);

		/// <summary>
		/// Command that adds or updates the current selection.
		/// </summary>
		public IAsyncRelayCommand AddOrUpdateSelectionCommand => new AsyncRelayCommand<string>(AddOrUpdateSelection, _ => true);

		/// <summary>
		/// Command that removes an item from the selection.
		/// </summary>
		public IAsyncRelayCommand RemoveFromSelectionCommand => new AsyncRelayCommand<string>(RemoveFromSelection, _ => true);

		/// <summary>
		/// Command to accept the current input and close the dialog.
		/// </summary>
		public ICommand AcceptInputCommand => new RelayCommand(AcceptInput, () => true);

		/// <summary>
		/// Command to cancel the input and close the dialog.
		/// </summary>
		public ICommand CancelInputCommand => new RelayCommand(CancelInput, () => true);

		/// <summary>
		/// The collection from which the user may select items.
		/// </summary>
		public List<string> SelectableItems
		{
			get => _SelectableItems;
			set => SetProperty(ref _SelectableItems, value);
		}

		/// <summary>
		/// The collection of currently selected items.
		/// </summary>
		public List<string> SelectedItems
		{
			get => _SelectedItems;
			set => SetProperty(ref _SelectedItems, value);
		}


		/// <summary>
		/// View used to filter and sort the source collection of selectable items.
		/// </summary>
		public ICollectionView SelectableItemsView
		{
			get => _SelectableItemsView;
			set => SetProperty(ref _SelectableItemsView, value);
		}

		/// <summary>
		/// View used to filter and sort the source collection of selected items.
		/// </summary>
		public ICollectionView SelectedItemsView
		{
			get => _SelectedItemsView;
			set => SetProperty(ref _SelectedItemsView, value);
		}

		/// <summary>
		/// Indicates whether any items are currently selected.
		/// </summary>
		public bool HasSelectedItems
		{
			get => _HasSelectedItems;
			set => SetProperty(ref _HasSelectedItems, value);
		}

		/// <summary>
		/// Whether multiple selection is allowed.
		/// </summary>
		public bool AllowMultiSelection
		{
			get => _AllowMultiSelection;
			set => SetProperty(ref _AllowMultiSelection, value);
		}

		/// <summary>
		/// String filter applied to the selectable collection view.
		/// </summary>
		public string StringFilter
		{
			get => _StringFilter;
			set => SetProperty(ref _StringFilter, value);
		}

		#endregion

		#region Private Interface

		/// <summary>
		/// Sets the selectable items and resets the view.
		/// </summary>
		/// <param name="items">Items to be shown as available for selection.</param>
		private async Task SetSelectableItems(List<string>? items)
		{
			if (items is null)
				return;

			// Cleared and refilled in place so that SelectableItemsView, which wraps this list,
			// sees the new items.
			SelectableItems.Clear();
			SelectableItems.AddRange([.. items]);

			SelectableItemsView?.Refresh();
			await Task.CompletedTask;
		}

		/// <summary>
		/// Sets the selected items and recalculates selection state.
		/// </summary>
		/// <param name="items">Items to be shown as selected.</param>
		private async Task SetSelectedItems(List<string>? items)
		{
			if (items is null)
				return;

			// Appends to the current selection without clearing it or skipping entries that are
			// already present.
			SelectedItems.AddRange([.. items]);

			SelectedItemsView?.Refresh();
			// HasSelectedItems is stored, not derived, so it is recomputed after each change.
			HasSelectedItems = SelectedItems.Count > 0;

			await Task.CompletedTask;
		}

		/// <summary>
		/// Adds the specified item to the selection.
		/// </summary>
		/// <param name="item">Item to be added to the selection.</param>
		private async Task AddOrUpdateSelection(string? item)
		{
			if (item is null)
				return;

			// Strings that are already selected are ignored, so this path adds no duplicates.
			if (SelectedItems.Contains(item))
				return;

			// In single-select mode the new string replaces the previous one.
			if (!AllowMultiSelection)
				SelectedItems.Clear();

			SelectedItems.Add(item);
			SelectedItemsView.Refresh();
			HasSelectedItems = SelectedItems.Count > 0;

			await Task.CompletedTask;
		}

		/// <summary>
		/// Removes the specified item from the selection.
		/// </summary>
		/// <param name="item">Item to be removed from selection.</param>
		private async Task RemoveFromSelection(string? item)
		{
			if (item is null)
				return;

			if (!SelectedItems.Contains(item))
				return;

			// List.Remove drops only the first occurrence, so copies added through
			// SetSelectedItems can remain.
			SelectedItems.Remove(item);
			SelectedItemsView.Refresh();
			HasSelectedItems = SelectedItems.Count > 0;

			await Task.CompletedTask;
		}

		/// <summary>
		/// Filters items based on the current string filter.
		/// </summary>
		/// <param name="item">Item to evaluate.</param>
		/// <returns>True if the item should be included in the view, otherwise false.</returns>
		private bool SelectableItemsFilter(object item)
		{
			string? matchStr = StringFilter;
			// An empty or whitespace filter shows every item.
			if (string.IsNullOrWhiteSpace(matchStr))
				return true;

			var itm = item as string;
			if (itm is null)
				return true;

			// Case-insensitive substring match: the filter "ab" keeps "Table" and "ABC".
			return itm.Contains(matchStr, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>
		/// Triggers the <see cref="InputAccepted"/> event.
		/// </summary>
		private void AcceptInput()
		{
			// Handlers receive the same list that the view model keeps editing, not a copy.
			InputAccepted?.Invoke(this, SelectedItems);
		}

		/// <summary>
		/// Triggers the <see cref="InputCancelled"/> event.
		/// </summary>
		private void CancelInput()
		{
			InputCancelled?.Invoke(this, EventArgs.Empty);
		}

		#endregion

	}
}
