using SiMon_Classes;

namespace PelroVan.WPF.Login
{
    /// <summary>
    /// One theme the settings page offers: the theme, the name shown for it and whether it is the
    /// default.
    /// </summary>
    public class ThemeHelper
    {
        public ThemeHelper(CurrentAppTheme theme, string displayName, bool isDefault)
        {
            Theme = theme;
            DisplayName = displayName;
            IsDefault = isDefault;
        }

        public CurrentAppTheme Theme { get; }
        public string DisplayName { get; }
        public bool IsDefault { get; }

        public override string ToString() => DisplayName;
    }
}
