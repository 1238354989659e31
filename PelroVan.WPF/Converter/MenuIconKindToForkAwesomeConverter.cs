/*
 * Translates menu icon kinds to ForkAwesome icon kinds and back for WPF bindings, with
 * IconKindTranslator doing the mapping in both directions.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using MahApps.Metro.IconPacks;
using PelroVan.WPF.Utility;
using SiMon_Common.Enums;

namespace PelroVan.WPF.Converter;

public class MenuIconKindToForkAwesomeConverter : IValueConverter
{
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        if (value is not MenuIconKind iconKind) return value;
        return IconKindTranslator.ToForkAwesome(iconKind);
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
    {
        // A value that is not a ForkAwesome kind, including null, is handed back as it is rather
        // than mapped.
        if (value is not PackIconForkAwesomeKind selectedIcon) return value;
        return IconKindTranslator.FromForkAwesomeToMenuIcon(selectedIcon);
    }
}
