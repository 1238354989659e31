namespace PelroVan.WPF.Models
{
    /// <summary>
    /// The axes on which a point snaps to a SnappingPoint.
    /// </summary>
    public enum SnappingDirection
    {
        None,
        Horizontal,
        Vertical,
        HorizontalAndVertical
    }
}
