namespace PelroVan.WPF.Models;

/// <summary>
/// A point or an offset in two dimensions; (0, 0) by default.
/// </summary>
public readonly record struct Point2D(double X, double Y)
{
    /// <summary>
    /// The point moved by the given offsets.
    /// </summary>
    public Point2D Add(double x, double y) => new(X + x, Y + y);
}
