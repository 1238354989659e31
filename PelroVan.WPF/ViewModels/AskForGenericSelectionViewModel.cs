using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using PelroVan.WPF.Interfaces;
using SiMon_Common.Interfaces;
using SiMon_Common.Models;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows.Input;

namespace PelroVan.WPF.ViewModels
{
	/// <summary>
	/// ViewModel for selecting multiple <see cref="GenericDialogSelectable"/> instances from a list  of <see cref="AvailableItems"/>.
	/// </summary>
	public class AskForGenericSelectionViewModel : ObservableObject, IDialogViewModel<ObservableCollection<GenericDialogSelectable>>
	{
		#region Private Fields

		/// <summary>
		/// AvailableItems holds the full list, SelectableItems the subset that passes StringFilter,
		/// and SelectedItems the current choice. HasSelectedItems is stored rather than derived, so
		/// every method that changes the selection recomputes it.
		/// </summary>
		private bool _HasSelectedItems;
		private bool _AllowMultiSelection;
		private ObservableCollection<GenericDialogSelectable> _AvailableItems = [];
		private ObservableCollection<GenericDialogSelectable> _SelectableItems = [];
		private ObservableCollection<GenericDialogSelectable> _SelectedItems = [];
		private string _StringFilter = "";

		#endregion

		#region Construction

		/// <summary>
		/// Initializes a new instance of the <see cref="AskForGenericSelectionViewModel"/> class.
		/// </summary>
		public AskForGenericSelectionViewModel()
		{
			// The view model listens to its own notifications so that a change to StringFilter
			// rebuilds SelectableItems.
			PropertyChanged += AskForGenericSelectionViewModel_PropertyChanged;
		}

		/// <summary>
		/// Handles property changes and updates views when filters change.
		/// </summary>
		private void AskForGenericSelectionViewModel_PropertyChanged(object? sender, PropertyChangedEventArgs e)
		{
			// Only StringFilter changes trigger filtering; assigning AvailableItems or
			// SelectableItems does not reapply the filter.
			if (!e.PropertyName.Equals("StringFilter"))
				return;

			// Walks the full list and edits SelectableItems in place. Items that become visible
			// again are appended, so the order can drift from AvailableItems: with A, B, C, hiding
			// B and then showing it gives A, C, B.
			foreach (GenericDialogSelectable gds in this.AvailableItems)
			{
				if (SelectableItemsFilter(gds))
				{
					// Skipping items already present keeps SelectableItems free of duplicates
					// across repeated filter changes.
					if (!this.SelectableItems.Contains(gds))
						this.SelectableItems.Add(gds);
				}
				else
					this.SelectableItems.Remove(gds);
			}
		}

		#endregion

		#region Public Interface

		/// <summary>
		/// Raised when user confirms/selects input.
		/// </summary>
		public event EventHandler<ObservableCollection<GenericDialogSelectable>> InputAccepted = null!;

		/// <summary>
		/// Raised when user cancels input.
		/// </summary>
		public event EventHandler InputCancelled = null!;

		/// <summary>
		/// Command that sets the selectable items.
		/// </summary>
		public IAsyncRelayCommand SetSelectableItemsCommand => new AsyncRelayCommand<ObservableCollection<GenericDialogSelectable>>(SetSelectableItems, _ => true);

		/// <summary>
		/// Command that sets the selected items.
		/// </summary>
		public IAsyncRelayCommand SetSelectedItemsCommand => new AsyncRelayCommand<ObservableCollection<GenericDialogSelectable>>(SetSelectedItems, _ => true);

		/// <summary>
		/// Command that adds or updates the current selection.
		/// </summary>
		public IAsyncRelayCommand AddOrUpdateSelectionCommand => new AsyncRelayCommand<GenericDialogSelectable>(AddOrUpdateSelection, _ => true);

		/// <summary>
		/// Command that removes an item from the selection.
		/// </summary>
		public IAsyncRelayCommand RemoveFromSelectionCommand => new AsyncRelayCommand<GenericDialogSelectable>(RemoveFromSelection, _ => true);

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
		public ObservableCollection<GenericDialogSelectable> AvailableItems
		{
			get => _AvailableItems;
			set => SetProperty(ref _AvailableItems, value);
		}

		/// <summary>
		/// The collection which is showed after the filter process
		/// </summary>
		public ObservableCollection<GenericDialogSelectable> SelectableItems
		{
			get => _SelectableItems;
			set => SetProperty(ref _SelectableItems, value);
		}

		/// <summary>
		/// The collection of currently selected items.
		/// </summary>
		public ObservableCollection<GenericDialogSelectable> SelectedItems
		{
			get => _SelectedItems;
			set => SetProperty(ref _SelectedItems, value);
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
		private async Task SetSelectableItems(ObservableCollection<GenericDialogSelectable>? items)
		{
			if (items is null)
				return;

			// The old collections are emptied before being replaced, so anything still holding
			// those instances sees them empty.
			SelectableItems.Clear();
			AvailableItems.Clear();

			// Two separate copies, so removals from SelectableItems during filtering never touch
			// AvailableItems or the caller's collection. Both start unfiltered, whatever
			// StringFilter currently holds.
			ObservableCollection<GenericDialogSelectable> selectableItemsCopy = [];
			foreach (GenericDialogSelectable gds in items)
			{
				selectableItemsCopy.Add(gds);
			}
			SelectableItems = selectableItemsCopy;

			ObservableCollection<GenericDialogSelectable> availableItemsCopy = [];
			foreach (GenericDialogSelectable gds in items)
			{
				availableItemsCopy.Add(gds);
			}
			AvailableItems = availableItemsCopy;

			// Completes synchronously; the await only gives the method the Task shape that
			// AsyncRelayCommand expects.
			await Task.CompletedTask;
		}

		/// <summary>
		/// Sets the selected items and recalculates selection state.
		/// </summary>
		/// <param name="items">Items to be shown as selected.</param>
		private async Task SetSelectedItems(ObservableCollection<GenericDialogSelectable>? items)
		{
			if (items is null)
				return;

			// Copies the input so that later additions and removals leave the caller's collection
			// unchanged.
			ObservableCollection<GenericDialogSelectable> selectedItemsCopy = [];

			foreach (GenericDialogSelectable gds in items)
				selectedItemsCopy.Add(gds);

			SelectedItems = selectedItemsCopy;

			HasSelectedItems = SelectedItems.Count > 0;

			await Task.CompletedTask;
		}

		/// <summary>
		/// Adds the specified item to the selection.
		/// </summary>
		/// <param name="item">Item to be added to the selection.</param>
		private async Task AddOrUpdateSelection(GenericDialogSelectable? item)
		{
			if (item is null)
				return;

			// Picking an item that is already selected does nothing, so the selection never holds
			// duplicates, and picking it again in single-select mode keeps it.
			if (SelectedItems.Contains(item))
				return;

			// Without multi-selection the new item replaces the previous one, leaving at most one
			// entry.
			if (!AllowMultiSelection)
				SelectedItems.Clear();

			SelectedItems.Add(item);

			HasSelectedItems = SelectedItems.Count > 0;

			await Task.CompletedTask;
		}

		/// <summary>
		/// Removes the specified item from the selection.
		/// </summary>
		/// <param name="item">Item to be removed from selection.</param>
		private async Task RemoveFromSelection(GenericDialogSelectable? item)
		{
			if (item is null)
				return;

			if (!SelectedItems.Contains(item))
				return;

			SelectedItems.Remove(item);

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
			if (string.IsNullOrWhiteSpace(matchStr))
				return true;

			var itm = item as GenericDialogSelectable;
			// Items with a null or blank Name stay visible whatever the filter.
			if (itm is null || string.IsNullOrWhiteSpace(itm.Name))
				return true;

			var name = itm.Name;
			// Case-insensitive substring match: the filter "ab" keeps "Table" and "ABC".
			return name.Contains(matchStr, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>
		/// Triggers the <see cref="InputAccepted"/> event.
		/// </summary>
		private void AcceptInput()
		{
			// Handlers receive the live SelectedItems collection, not a snapshot.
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
