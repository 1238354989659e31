namespace PelroVan.WPF.Models
{
    /// <summary>
    /// The curve a smart line is drawn with.
    /// </summary>
    public enum SmartLineMode
    {
        Straight,
        QuadraticBezier,
        CubicBezier
    }
}
