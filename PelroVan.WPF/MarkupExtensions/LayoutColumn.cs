/*
 * Reads attached layout values off a GridViewColumn. Both helpers look only at the local value and
 * accept it only when its runtime type exactly equals the property's type. An unset value
 * (DependencyProperty.UnsetValue) or a binding expression therefore counts as absent.
 */
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.MarkupExtensions;

public abstract class LayoutColumn
{
	protected static bool HasPropertyValue(GridViewColumn column, DependencyProperty dp)
	{
		if (column == null)
		{
			throw new System.ArgumentNullException(nameof(column));
		}

		object val = column.ReadLocalValue(dp);

		if (val != null && val.GetType() == dp.PropertyType)
		{
			return true;
		}

		return false;
	}

	protected static double? GetColumnWidth(GridViewColumn column, DependencyProperty dp)
	{
		if (column == null)
		{
			throw new System.ArgumentNullException(nameof(column));
		}

		object val = column.ReadLocalValue(dp);

		if (val != null && val.GetType() == dp.PropertyType)
		{
			return (double)val;
		}

		return null;
	}
}
