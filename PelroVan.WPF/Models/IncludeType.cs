namespace PelroVan.WPF.Models
{
    /// <summary>
    /// How a schema is brought into another one: as an include or behind a button.
    /// </summary>
    public enum IncludeType
    {
        Include,
        Button
    }
}
