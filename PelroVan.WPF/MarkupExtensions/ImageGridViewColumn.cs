/*
 * Serves as a grid view column whose cells show an Image. The constructor builds a cell
 * DataTemplate whose Image source binds to the row item, with this column as the converter.
 * Subclasses turn each item into an ImageSource through GetImageSource.
 */
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;

namespace PelroVan.WPF.MarkupExtensions;

public abstract class ImageGridViewColumn : GridViewColumn, IValueConverter
{
	protected abstract ImageSource GetImageSource(object value);

	protected ImageGridViewColumn() : this(Stretch.None)
	{
	}

	protected ImageGridViewColumn(Stretch imageStretch)
	{
		FrameworkElementFactory image = new FrameworkElementFactory(typeof(Image));

		Binding sourceBinding = new Binding
		{
			Converter = this,
			Mode = BindingMode.OneWay
		};
		image.SetBinding(Image.SourceProperty, sourceBinding);

		// Binding to a constant source fixes Stretch for the whole column. The parameterless
		// constructor passes Stretch.None.
		Binding stretchBinding = new Binding { Source = imageStretch };
		image.SetBinding(Image.StretchProperty, stretchBinding);

		this.CellTemplate = new DataTemplate
		{
			VisualTree = image
		};
	}

	object IValueConverter.Convert(object value, System.Type targetType, object parameter, CultureInfo culture)
	{
		return GetImageSource(value);
	}

	object IValueConverter.ConvertBack(object value, System.Type targetType, object parameter, CultureInfo culture)
	{
		throw new System.NotSupportedException();
	}
}
