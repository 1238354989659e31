/*
 * Defines an attached Width property that marks a GridViewColumn as fixed-width. IsFixedColumn and
 * GetFixedWidth read only a locally set value through the LayoutColumn helpers. ApplyWidth sets
 * the value and returns the same column, so calls can be chained.
 */
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.MarkupExtensions;

public sealed class FixedColumn : LayoutColumn
{
	/// <summary>
	/// The private constructor blocks instances; only the static members are used.
	/// </summary>
	private FixedColumn()
	{
	}

	public static readonly DependencyProperty WidthProperty =
		DependencyProperty.RegisterAttached("Width", typeof(double), typeof(FixedColumn));

	public static double GetWidth(DependencyObject obj)
	{
		return (double)obj.GetValue(WidthProperty);
	}

	public static void SetWidth(DependencyObject obj, double width)
	{
		obj.SetValue(WidthProperty, width);
	}

	public static bool IsFixedColumn(GridViewColumn column)
	{
		if (column == null)
		{
			return false;
		}

		return HasPropertyValue(column, WidthProperty);
	}

	public static double? GetFixedWidth(GridViewColumn column)
	{
		return GetColumnWidth(column, WidthProperty);
	}

	public static GridViewColumn ApplyWidth(GridViewColumn gridViewColumn, double width)
	{
		SetWidth(gridViewColumn, width);
		return gridViewColumn;
	}
}
