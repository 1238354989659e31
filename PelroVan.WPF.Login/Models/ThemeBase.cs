namespace PelroVan.WPF.Login.Models
{
    /// <summary>
    /// The base colour scheme a caller may ask the login screens to use.
    /// </summary>
    public enum ThemeBase
    {
        Dark,
        Light
    }
}
