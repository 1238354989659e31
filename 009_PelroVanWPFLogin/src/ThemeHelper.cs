namespace PelroVan.WPF.Login
{
    /// <summary>
    /// Declares no members. It exists only as a type.
    /// </summary>
    public class ThemeHelper
    {
    }
}
