namespace PelroVan.WPF.Models;

/// <summary>
/// The four sides of a margin, in WPF's order, without a dependency on WPF's Thickness.
/// </summary>
public readonly record struct Margin(double Left, double Top, double Right, double Bottom);
