/*
 * Holds the settable default priority that AdjustAutomatically uses as its stop marker.
 */
namespace PelroVan.WPF.Controls;

public static class OrderListConstants
{
    public static int DefaultPriority { get; set; } = 9999;
}
