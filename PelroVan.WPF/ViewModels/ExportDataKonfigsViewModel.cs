/*
 * Runs a three-page wizard that exports a list of data configurations to a separated text file
 * with a .csv extension. On the first page the user ticks properties in a selectable list. Leaving
 * that page copies the ticked items into a separate ordered list, which the second page reorders.
 * The third page picks a directory and file name. Both lists share the same item objects, so
 * OrderID values set on the order page carry back into the selection list and shape the next
 * rebuild. A PropertyChanged hook recomputes the result path, and the export writes an optional
 * header plus one line per configuration in the ordered column layout.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Data;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Enums;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using SiMon_Common.ReturnValues;
using PelroVan.WPF.Models;

namespace PelroVan.WPF.ViewModels;

public partial class ExportDataKonfigsViewModel : ObservableObject
{
	private readonly clsCacheBase _Cache;
	private readonly List<clsDataKonfig> _DataKonfigs = new();
	private readonly IMessenger _Messenger;
	/// <summary>
	/// Holds every exportable property with its IsSelected flag; the constructor replaces this
	/// initial list with the one from GenerateSelectableProperties.
	/// </summary>
	private readonly List<SelectableItem<ExportDatakonfigProperty>> _SelectableProperties = new();
	/// <summary>
	/// Holds only the selected items, and FixOrderIDs keeps each item's OrderID equal to its index,
	/// which MoveItemUp and MoveItemDown rely on when they index by OrderID.
	/// </summary>
	private readonly List<SelectableItem<ExportDatakonfigProperty>> _OrderedProperties = new();
	private readonly ILogger _Logger;
	private readonly ISimonDialogService _DialogService;

	[ObservableProperty] private ICollectionView _SelectedPropertiesView;
	[ObservableProperty] private ICollectionView _PropertyOrderView;

	[ObservableProperty] private ExportDatakonfigMenuType _CurrentMenuType;
	/// <summary>
	/// These starting values match what SetPreviousNextFlags sets for SelectColumns.
	/// </summary>
	[ObservableProperty] private bool _HasNext = true;
	[ObservableProperty] private bool _HasPrevious;

	[ObservableProperty] private string _ExportLocationPath = "";
	[ObservableProperty] private bool _OverwriteIfExists;

	[ObservableProperty] private string _ExportFileName = "Export";
	[ObservableProperty] private string _ExportResultPath = "";
	[ObservableProperty] private bool _IsToastVisible;
	[ObservableProperty] private string _ToastMessage;
	[ObservableProperty] private bool _PrependTimestamp = true;
	[ObservableProperty] private bool _AddHeaderLine = true;
	/// <summary>
	/// Placed between columns in both the header and the data lines; any string works, including
	/// several characters.
	/// </summary>
	[ObservableProperty] private string _CommaSeparator = ",";
	[ObservableProperty] private bool _ShowStartExportButton;

	public ExportDataKonfigsViewModel(clsCacheBase cache, List<clsDataKonfig> dks, ISimonDialogService dialogService, IMessenger messenger, ILogger logger)
	{
		_Cache = cache;
		_DialogService = dialogService;
		_Messenger = messenger;
		_DataKonfigs.AddRange(dks);
		_Logger = logger;

		// Generate selection
		_SelectableProperties = GenerateSelectableProperties();
		// The default view wraps the same item objects, so ticking a box in the UI changes
		// IsSelected directly on the items that UpdateOrderedProperties later filters.
		SelectedPropertiesView = CollectionViewSource.GetDefaultView(_SelectableProperties);

		// Generate order
		PropertyOrderView = CollectionViewSource.GetDefaultView(_OrderedProperties);
		// Sorting by OrderID makes the order page follow the renumbering done after each move once
		// the view is refreshed.
		PropertyOrderView.SortDescriptions.Add(new SortDescription("OrderID", ListSortDirection.Ascending));

		// Make sure changes to export path immediately reflect in the text
		PropertyChanged += ExportDataKonfigsViewModel_PropertyChanged;
	}

	/// <summary>
	/// The view model listens to its own notifications so that any edit to these three inputs
	/// rebuilds ExportResultPath at once.
	/// </summary>
	private void ExportDataKonfigsViewModel_PropertyChanged(object? sender, PropertyChangedEventArgs e)
	{
		switch (e.PropertyName)
		{
			case nameof(PrependTimestamp):
			case nameof(ExportFileName):
			case nameof(ExportLocationPath):
				UpdateResultPath();
				break;
		}
	}

	/// <summary>
	/// The timestamp is taken when an input changes, not when the export runs. For example,
	/// location "C:\Out", name "data.txt" and timestamp on give "C:\Out\yyyyMMdd-HHmmss_data.csv"
	/// with the current time filled in.
	/// </summary>
	private void UpdateResultPath()
	{
		var fileName = ExportFileName;

		// The "Export" fallback applies only without a timestamp; with one, a blank name still
		// yields the timestamp and underscore as the file name.
		if (string.IsNullOrWhiteSpace(fileName) && !PrependTimestamp)
			fileName = "Export";

		if (PrependTimestamp)
			fileName = DateTime.Now.ToString("yyyyMMdd-HHmmss") + "_" + ExportFileName;

		var path = Path.Combine(ExportLocationPath, fileName);
		// Replaces any extension the user typed, so "report.txt" becomes "report.csv".
		path = Path.ChangeExtension(path, ".csv");
		ExportResultPath = path;
	}

	/// <summary>
	/// Each access of one of these properties builds a new command, and every command can always
	/// execute.
	/// </summary>
	public IAsyncRelayCommand UpdateOrderedPropertiesCommand
		=> new AsyncRelayCommand(UpdateOrderedProperties, () => true);

	public IAsyncRelayCommand SelectAllPropertiesCommand
		=> new AsyncRelayCommand(SelectAllProperties, () => true);

	public IAsyncRelayCommand UnselectAllPropertiesCommand
		=> new AsyncRelayCommand(UnselectAllProperties, () => true);

	public IAsyncRelayCommand MoveItemDownCommand
		=> new AsyncRelayCommand<SelectableItem<ExportDatakonfigProperty>>(MoveItemDown, _ => true);

	public IAsyncRelayCommand MoveItemUpCommand
		=> new AsyncRelayCommand<SelectableItem<ExportDatakonfigProperty>>(MoveItemUp, _ => true);

	public IAsyncRelayCommand GoToPreviousPageCommand
		=> new AsyncRelayCommand(GoToPreviousPage, () => true);

	public IAsyncRelayCommand GoToNextPageCommand
		=> new AsyncRelayCommand(GoToNextPage, () => true);

	public IAsyncRelayCommand SelectExportDirectoryCommand
		=> new AsyncRelayCommand(SelectExportDirectory, () => true);

	public IAsyncRelayCommand OpenExplorerCommand
		=> new AsyncRelayCommand(OpenExplorer, () => true);

	public IAsyncRelayCommand StartExportCommand
		=> new AsyncRelayCommand(StartExport, () => true);

	private async Task SelectExportDirectory()
	{
		// An empty list covers an invalid request, a cancel or no selection; only the first
		// returned path is used.
		var result = await GetDirectoryPathInput();

		if (result.Count == 0)
		{
			return;
		}

		ExportLocationPath = result[0];
	}

	// Navigation methods
	private async Task GoToPreviousPage()
	{
		if (!HasPrevious)
			return;

		// Steps back through the enum's integer value, so the pages must be declared consecutively
		// in wizard order; the clamp stops it going below 0.
		var previousMenuType = (int)CurrentMenuType - 1;

		if (previousMenuType < 0)
			previousMenuType = 0;

		CurrentMenuType = (ExportDatakonfigMenuType)previousMenuType;
		SetPreviousNextFlags(CurrentMenuType);

		await Task.CompletedTask;
	}

	private async Task GoToNextPage()
	{
		if (!HasNext)
			return;

		switch (CurrentMenuType)
		{
			case ExportDatakonfigMenuType.SelectColumns:
				// The ordered list is rebuilt every time the user leaves the selection page, so
				// newly ticked or unticked columns show up on the order page.
				await UpdateOrderedProperties();
				CurrentMenuType = ExportDatakonfigMenuType.OrderColumns;
				break;
			case ExportDatakonfigMenuType.OrderColumns:
				CurrentMenuType = ExportDatakonfigMenuType.ExportKonfigs;
				break;
			case ExportDatakonfigMenuType.ExportKonfigs:
				SendClose();
				break;
		}

		SetPreviousNextFlags(CurrentMenuType);
		await Task.CompletedTask;
	}

	private void SendClose()
	{
		_Messenger.Send(new CloseLocalWindowMessage());
	}

	private void SetPreviousNextFlags(ExportDatakonfigMenuType type)
	{
		switch (type)
		{
			case ExportDatakonfigMenuType.SelectColumns:
				HasPrevious = false;
				HasNext = true;
				ShowStartExportButton = false;
				break;
			case ExportDatakonfigMenuType.OrderColumns:
				HasPrevious = true;
				HasNext = true;
				ShowStartExportButton = false;
				break;
			case ExportDatakonfigMenuType.ExportKonfigs:
				HasPrevious = true;
				HasNext = false;
				ShowStartExportButton = true;
				break;
		}
	}

	private async Task UpdateOrderedProperties()
	{
		var selectedItems = _SelectableProperties.Where(x => x.IsSelected);
		// OrderBy is stable, so items with equal OrderID keep their selection-list order. For
		// example, ticked Name(0), LastValue(1) and Unit(4) become 0, 1 and 2.
		var currentlyOrderedItems = selectedItems.OrderBy(x => x.OrderID).ToList();

		// Order whole list
		_OrderedProperties.Clear();
		_OrderedProperties.AddRange(currentlyOrderedItems);
		// Renumbering writes to the shared objects, so unticked items keep their older OrderID
		// values for a later rebuild.
		FixOrderIDs();

		PropertyOrderView?.Refresh();
		await Task.CompletedTask;
	}

	// Enumerate over the items and fix the order IDs
	private void FixOrderIDs()
	{
		for (var index = 0; index < _OrderedProperties.Count; index++)
		{
			var item = _OrderedProperties[index];
			item.OrderID = index;
		}
	}

	private async Task SelectAllProperties()
	{
		foreach (var item in _SelectableProperties)
		{
			item.IsSelected = true;
		}

		await Task.CompletedTask;
	}

	private async Task UnselectAllProperties()
	{
		foreach (var item in _SelectableProperties)
		{
			item.IsSelected = false;
		}

		await Task.CompletedTask;
	}

	private async Task MoveItemUp(SelectableItem<ExportDatakonfigProperty> item)
	{
		var orderedItems = _OrderedProperties;
		// The OrderID doubles as the list index. For example, an item with OrderID 2 swaps with
		// index 1, and renumbering then gives it OrderID 1.
		var itemIndex = item.OrderID;

		// Item is first in list - do nothing (failsafe)
		if (itemIndex == 0)
			return;

		// Item before current item
		var itemBefore = orderedItems[itemIndex - 1];

		orderedItems[itemIndex - 1] = item;
		orderedItems[itemIndex] = itemBefore;

		// Enumerate over the items and fix the order IDs
		FixOrderIDs();

		// Complete reorder of list
		PropertyOrderView?.Refresh();

		await Task.CompletedTask;
	}

	private async Task MoveItemDown(SelectableItem<ExportDatakonfigProperty> item)
	{
		var orderedItems = _OrderedProperties;
		// Uses the same OrderID-as-index rule as MoveItemUp, checking against Count - 1 instead of
		// 0.
		var itemIndex = item.OrderID;

		// Item is last in list - do nothing
		if (itemIndex == orderedItems.Count - 1)
			return;

		// Item after current item
		var itemAfter = orderedItems[itemIndex + 1];

		orderedItems[itemIndex + 1] = item;
		orderedItems[itemIndex] = itemAfter;

		// Enumerate over the items and fix the order IDs
		FixOrderIDs();

		// Complete reorder of list
		PropertyOrderView?.Refresh();

		await Task.CompletedTask;
	}

	private async Task StartExport()
	{
		string exportDirectory = ExportLocationPath;
		// The checks run in order: directory text, directory existence after trying to create it,
		// file path, then overwrite policy. Each failure shows a toast and stops. No try/catch
		// surrounds these file operations, so an IO exception propagates out of the command.
		string exportFile = ExportResultPath;

		if (string.IsNullOrWhiteSpace(exportDirectory))
		{
			ShowToast("Invalid directory");
			return;
		}

		if (!Directory.Exists(exportDirectory))
			Directory.CreateDirectory(exportDirectory);

		if (!Directory.Exists(exportDirectory))
		{
			ShowToast("Could not create directory");
			return;
		}

		if (string.IsNullOrWhiteSpace(exportFile))
		{
			ShowToast("Invalid file path");
			return;
		}

		if (File.Exists(exportFile))
		{
			if (OverwriteIfExists)
			{
				File.Delete(exportFile);
			}
			else
			{
				ShowToast("File already exists");
				return;
			}
		}

		StringBuilder builder = new();
		string separator = CommaSeparator;

		// Columns come from _OrderedProperties and rows follow the order of _DataKonfigs as passed
		// to the constructor.
		HandleHeaderLine(builder, separator);

		foreach (var dk in _DataKonfigs)
		{
			ExportLine(builder, dk, separator);
		}

		File.WriteAllText(exportFile, builder.ToString());
		ShowToast("Export successful");

		await Task.CompletedTask;
	}

	private void HandleHeaderLine(StringBuilder builder, string separator)
	{
		if (!AddHeaderLine)
			return;

		// The header is marked by a leading '#'. For example, Name and Last value with "," give
		// "#Name,Last value".
		builder.Append('#');

		for (var index = 0; index < _OrderedProperties.Count; index++)
		{
			var item = _OrderedProperties[index];

			builder.Append(item.DisplayIdentifier);

			if (index < _OrderedProperties.Count - 1)
				builder.Append(separator);
		}

		builder.AppendLine();
	}

	private void ExportLine(StringBuilder builder, clsDataKonfig dk, string separator)
	{
		// Each value goes through the StringBuilder.Append overload for its type. A property with
		// no case appends nothing but still gets a separator, so the column count stays aligned
		// with the header.
		for (var index = 0; index < _OrderedProperties.Count; index++)
		{
			var item = _OrderedProperties[index];
			switch (item.Item)
			{
				case ExportDatakonfigProperty.Description:
					builder.Append(dk.bez);
					break;
				case ExportDatakonfigProperty.Name:
					builder.Append(dk.sName);
					break;
				case ExportDatakonfigProperty.LastValue:
					builder.Append(dk.LastValue);
					break;
				case ExportDatakonfigProperty.LastValueDate:
					builder.Append(dk.Datum);
					break;
				case ExportDatakonfigProperty.Unit:
					builder.Append(dk.Einheit);
					break;
				case ExportDatakonfigProperty.History:
					builder.Append(dk.history);
					break;
				case ExportDatakonfigProperty.ValueType:
					builder.Append(dk.valuetyp);
					break;
			}

			if (index < _OrderedProperties.Count - 1)
				builder.Append(separator);
		}

		builder.AppendLine();
	}

	private async Task OpenExplorer()
	{
		try
		{
			// Exceptions from starting the process are logged rather than shown as a toast.
			var path = ExportLocationPath;
			if (!Directory.Exists(path))
			{
				ShowToast("Directory does not exist");
				return;
			}
			System.Diagnostics.Process.Start("explorer.exe", path);
			await Task.CompletedTask;
		}
		catch (Exception e)
		{
			_Logger.LogError(e);
		}
	}

	#region Helper Methods
	/// <summary>
	/// Name and Last value start ticked, and the initial OrderID equals each item's position from 0
	/// to 6.
	/// </summary>
	private static List<SelectableItem<ExportDatakonfigProperty>> GenerateSelectableProperties()
	{
		return new List<SelectableItem<ExportDatakonfigProperty>>
		{
			new SelectableItem<ExportDatakonfigProperty>(ExportDatakonfigProperty.Name, "Name", true, 0),
			new SelectableItem<ExportDatakonfigProperty>(ExportDatakonfigProperty.LastValue, "Last value", true, 1),
			new SelectableItem<ExportDatakonfigProperty>(ExportDatakonfigProperty.LastValueDate, "Date of last value", false, 2),
			new SelectableItem<ExportDatakonfigProperty>(ExportDatakonfigProperty.Description, "Description", false, 3),
			new SelectableItem<ExportDatakonfigProperty>(ExportDatakonfigProperty.Unit, "Unit", false, 4),
			new SelectableItem<ExportDatakonfigProperty>(ExportDatakonfigProperty.History, "Has History", false, 5),
			new SelectableItem<ExportDatakonfigProperty>(ExportDatakonfigProperty.ValueType, "Value type", false, 6),
		};
	}

	/// <summary>
	/// The dialog result has three outcomes: a path list, Cancelled or Invalid. Invalid returns
	/// empty without a message, a cancel returns empty with a toast, and a missing list also falls
	/// back to empty.
	/// </summary>
	protected async Task<List<string>> GetDirectoryPathInput(bool allowMultiSelection = false, string? startupLocation = null)
	{
		List<string>? directoryInputs = null;
		var operationCancelled = false;
		var operationInvalid = false;

		var result = _DialogService.SendDirectoryPathRequest(allowMultiSelection, startupLocation);
		result
			.Switch(input => { directoryInputs = input; },
				(Cancelled _) => { operationCancelled = true; },
				(Invalid _) => { operationInvalid = true; });

		if (operationInvalid)
			return [];

		if (operationCancelled)
		{
			ShowToast("Operation cancelled");
			return [];
		}

		await Task.CompletedTask;
		return directoryInputs ?? [];
	}

	/// <summary>
	/// Generated setters skip notification when the value is unchanged, so showing the same message
	/// again while the toast is visible raises no new change events.
	/// </summary>
	private void ShowToast(string message)
	{
		ToastMessage = message;
		IsToastVisible = true;
	}
	#endregion
}
