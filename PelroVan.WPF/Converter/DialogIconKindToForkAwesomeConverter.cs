/*
 * Translates dialog icon kinds to ForkAwesome icon kinds and back for a two-way WPF binding, with
 * IconKindTranslator doing the mapping in both directions.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using MahApps.Metro.IconPacks;
using PelroVan.WPF.Utility;
using SiMon_Common.Enums;

namespace PelroVan.WPF.Converter;

public class DialogIconKindToForkAwesomeConverter : IValueConverter
{
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        // Anything that is not a dialog icon kind, including null, passes through unchanged.
        if (value is not DialogIconKind iconKind) return value;
        return IconKindTranslator.ToForkAwesome(iconKind);
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
    {
        if (value is not PackIconForkAwesomeKind selectedIcon) return value;
        return IconKindTranslator.FromForkAwesomeToDialogIcon(selectedIcon);
    }
}
