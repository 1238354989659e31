/*
 * Serves as a grid view column that is also its own value converter. The constructor binds
 * DisplayMemberBinding to the whole row item, with this column as the converter. Each cell's text
 * therefore comes from the subclass's ConvertValue, once Convert has checked the item against
 * BindingType.
 */
using System.Globalization;
using System.Windows.Controls;
using System.Windows.Data;

namespace PelroVan.WPF.MarkupExtensions;

public abstract class ConverterGridViewColumn : GridViewColumn, IValueConverter
{
	protected abstract object ConvertValue(object value);

	protected ConverterGridViewColumn(System.Type bindingType)
	{
		if (bindingType == null)
		{
			throw new System.ArgumentNullException(nameof(bindingType));
		}

		this.BindingType = bindingType;

		Binding binding = new Binding
		{
			Mode = BindingMode.OneWay,
			Converter = this
		};

		this.DisplayMemberBinding = binding;
	}

	public System.Type BindingType
	{
		get;
	}

	object IValueConverter.Convert(object value, System.Type targetType, object parameter, CultureInfo culture)
	{
		// A null item fails IsInstanceOfType and also throws.
		if (!this.BindingType.IsInstanceOfType(value))
		{
			throw new System.InvalidOperationException();
		}

		return this.ConvertValue(value);
	}

	object IValueConverter.ConvertBack(object value, System.Type targetType, object parameter, CultureInfo culture)
	{
		throw new System.NotSupportedException();
	}
}
