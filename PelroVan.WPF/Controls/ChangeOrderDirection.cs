namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Where a dropped orderable list element goes relative to its target.
    /// </summary>
    public enum ChangeOrderDirection
    {
        Before,
        After
    }
}
