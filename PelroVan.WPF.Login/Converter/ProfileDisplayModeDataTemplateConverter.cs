/*
 * Selects one of three settable DataTemplates from a ProfilesDisplayMode value, so a WPF binding
 * can change item templates by display mode. The conversion runs one way only.
 */
using System.Windows;
using System.Windows.Data;

namespace PelroVan.WPF.Login.Converter;
public class ProfileDisplayModeDataTemplateConverter : IValueConverter
{
    public DataTemplate SlimListItemDataTemplate { get; set; }
    public DataTemplate ListItemDataTemplate { get; set; }
    public DataTemplate TileItemDataTemplate { get; set; }

    /// <summary>
    /// Each template starts as an empty DataTemplate, so a template left unset in XAML still yields
    /// an empty template.
    /// </summary>
    public ProfileDisplayModeDataTemplateConverter()
    {
        SlimListItemDataTemplate = new DataTemplate();
        ListItemDataTemplate = new DataTemplate();
        TileItemDataTemplate = new DataTemplate();
    }

    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
        //Parse the object
        if(value is not ProfilesDisplayMode mode) return new DataTemplate();

        // A value that is not a ProfilesDisplayMode, or a mode without a mapping, gets a fresh
        // empty DataTemplate rather than null.
        return mode switch
        {
            ProfilesDisplayMode.GroupedTiles => TileItemDataTemplate,
            ProfilesDisplayMode.GroupedList => ListItemDataTemplate,
            ProfilesDisplayMode.GroupedListSlim => SlimListItemDataTemplate,
            _ => new DataTemplate()
        };
    }

    public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
        throw new NotImplementedException();
    }
}
