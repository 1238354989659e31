namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// The side and corner at which an AppBarControlToggleButton sits.
    /// </summary>
    public enum AppBarControlToggleButtonAlignment
    {
        TopLeft,
        TopRight,
        BottomLeft,
        BottomRight,
        LeftTop,
        LeftBottom,
        RightTop,
        RightBottom
    }
}
