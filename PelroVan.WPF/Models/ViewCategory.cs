namespace PelroVan.WPF.Models
{
    /// <summary>
    /// The group of the hamburger menu a view's entry belongs to.
    /// </summary>
    public enum ViewCategory
    {
        Home
    }
}
