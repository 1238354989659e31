/*
 * Wraps any value with observable selection state, sort order and display text so views can bind
 * to and toggle it. The wrapped value itself is fixed at construction, and a string-only subclass
 * passes every argument through to the generic base.
 */
using CommunityToolkit.Mvvm.ComponentModel;


namespace PelroVan.WPF.Models;

public partial class SelectableItem<T> : ObservableObject
{
	[ObservableProperty]
	private bool _IsSelected;

	/// <summary>sorting order of the checked value in the CheckedValues list</summary>
	[ObservableProperty]
	private int _OrderID;

	/// <summary>text displayed for this item</summary>
	[ObservableProperty]
	private string _DisplayIdentifier = "";

	public SelectableItem(T item, string identifier, bool isSelected = false, int orderID = 0)
	{
		Item = item;

		IsSelected = isSelected;
		DisplayIdentifier = identifier;
		OrderID = orderID;
	}

	/// <summary>
	/// Read-only, unlike the observable properties above, so it does not raise change notifications
	/// and cannot be swapped after construction.
	/// </summary>
	public T Item { get; }
}

public class SelectableStringItem(string item, string identifier, bool isSelected = false, int orderID = 0)
	: SelectableItem<string>(item, identifier, isSelected, orderID);
