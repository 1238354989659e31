/*
 * Turns a visibility flag into a height. True gives double.NaN, which WPF treats as Auto. False,
 * null or any non-bool value gives 0.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace PelroVan.WPF.Controls
{
	public class AppBarControlHeightConverter : IValueConverter
	{
		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			bool isVisible = value is bool visible && visible;
			return isVisible ? double.NaN : 0;
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			return false;
		}
	}
}
