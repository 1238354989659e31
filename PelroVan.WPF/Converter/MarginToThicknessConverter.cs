/*
 * Copies the four sides of a Margin model into a WPF Thickness and back, so a binding can edit the
 * model in both directions.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using SiMon_Common.Models;
using PelroVan.WPF.Models;

namespace PelroVan.WPF.Converter;

public class MarginToThicknessConverter : IValueConverter
{
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        // Values of any other type, including null, are returned unchanged.
        return value is Margin m ? new System.Windows.Thickness(m.Left, m.Top, m.Right, m.Bottom) : value;
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
    {
        return value is System.Windows.Thickness t ? new Margin(t.Left, t.Top, t.Right, t.Bottom) : value;
    }
}
