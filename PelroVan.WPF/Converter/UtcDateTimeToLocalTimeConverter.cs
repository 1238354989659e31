/*
 * Shows DateTime values in local time and turns edited values back into UTC.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace PelroVan.WPF.Converter;

public class UtcDateTimeToLocalTimeConverter : IValueConverter
{
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        if (value is not DateTime dt) return value;
        // ToLocalTime treats an Unspecified kind as UTC and returns a Local value unchanged.
        return dt.ToLocalTime();
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
    {
        if (value is not DateTime dt) return value;
        return dt.ToUniversalTime();
    }
}
