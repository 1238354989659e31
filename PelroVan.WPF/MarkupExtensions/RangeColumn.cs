using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.MarkupExtensions;

/// <summary>
/// Only static members are used. MinWidth and MaxWidth are attached properties set on a
/// GridViewColumn; the column's width is kept between them.
/// </summary>
public sealed class RangeColumn : LayoutColumn
{
	private RangeColumn()
	{
	}

	public static readonly DependencyProperty MinWidthProperty =
		DependencyProperty.RegisterAttached("MinWidth", typeof(double), typeof(RangeColumn));

	public static readonly DependencyProperty MaxWidthProperty =
		DependencyProperty.RegisterAttached("MaxWidth", typeof(double), typeof(RangeColumn));

	public static double GetMinWidth(DependencyObject obj) => (double)obj.GetValue(MinWidthProperty);

	public static void SetMinWidth(DependencyObject obj, double minWidth) => obj.SetValue(MinWidthProperty, minWidth);

	public static double GetMaxWidth(DependencyObject obj) => (double)obj.GetValue(MaxWidthProperty);

	public static void SetMaxWidth(DependencyObject obj, double maxWidth) => obj.SetValue(MaxWidthProperty, maxWidth);

	/// <summary>
	/// Sets the range and the width, clamped into the range. Returns the same column so calls can
	/// be chained.
	/// </summary>
	public static GridViewColumn ApplyWidth(GridViewColumn gridViewColumn, double minWidth, double width, double maxWidth)
	{
		SetMinWidth(gridViewColumn, minWidth);
		SetMaxWidth(gridViewColumn, maxWidth);
		gridViewColumn.Width = Math.Min(Math.Max(width, minWidth), maxWidth);
		return gridViewColumn;
	}
}
