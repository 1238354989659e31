// Stand-in for ControlzEx.Theming (ThemeManager, Theme), which MahApps.Metro brings along: the theme in use is
// the resource dictionary of the application that holds the MahApps colours (Styles/Themes/Light.Blue.xaml here).
using System.Windows;

namespace ControlzEx.Theming
{
    public class Theme
    {
        public Theme(ResourceDictionary resources) => Resources = resources;

        public ResourceDictionary Resources { get; }
    }

    public class ThemeManager
    {
        private const string _ThemeColorKey = "MahApps.Colors.AccentBase";

        public static ThemeManager Current { get; } = new();

        /// <summary>The theme merged into the application's resources, or null when none is.</summary>
        public Theme DetectTheme()
        {
            var resources = Application.Current?.Resources;
            var themeDictionary = resources is null ? null : FindThemeDictionary(resources);
            return themeDictionary is null ? null : new Theme(themeDictionary);
        }

        private static ResourceDictionary FindThemeDictionary(ResourceDictionary dictionary)
        {
            if (dictionary.Contains(_ThemeColorKey)) return dictionary;
            foreach (var merged in dictionary.MergedDictionaries)
            {
                var found = FindThemeDictionary(merged);
                if (found is not null) return found;
            }
            return null;
        }
    }
}
