/*
 * Turns a data configuration entry, or a bare type value, into a readable type label for WPF
 * display; Convert resolves the type and GetDisplayName maps it to text, and the reverse direction
 * throws.
 */
using SiMon_Classes;
using System;
using System.Globalization;
using System.Windows.Data;
using static SiMon_Classes.clsDataKonfig;
using SiMon_Common.Enums;

namespace PelroVan.WPF.Converter;

public class DataKonfigTypeDisplayConverter : IValueConverter
{
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        // Null or any other value type stays _nix, so the label reads "Undefined" rather than
        // failing.
        DataKonfigTyp type = DataKonfigTyp._nix;
        // A configuration object contributes its valuetyp field, while a bare type value is used
        // as it is.
        if (value is clsDataKonfig konfig) type = konfig.valuetyp;
        else if (value is DataKonfigTyp t) type = t;

        return GetDisplayName(type);
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        => throw new InvalidOperationException("Converter is one-way");

    /// <summary>
    /// Enum values not listed here read "Unknown"; note that _XAML is shown as "BLOB".
    /// </summary>
    private static string GetDisplayName(DataKonfigTyp type) => type switch
    {
        DataKonfigTyp._Bool => "Boolean",
        DataKonfigTyp._nix => "Undefined",
        DataKonfigTyp._Integer => "Integer",
        DataKonfigTyp._Numeric => "Floating point number",
        DataKonfigTyp._String => "Text",
        DataKonfigTyp._XAML => "BLOB",
        DataKonfigTyp._DateTime => "Timestamp",
        _ => "Unknown"
    };
}
