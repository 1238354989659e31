/*
 * Holds a content scale, X and Y content offsets, content width and height, and viewport width and
 * height as observable properties. Scale starts at 1.0 and all the others start at 0.
 */
using CommunityToolkit.Mvvm.ComponentModel;

namespace PelroVan.WPF.Models;

public partial class DataModel : ObservableObject
{
    [ObservableProperty]
    private double _ContentScale = 1.0;

    [ObservableProperty]
    private double _ContentOffsetX = 0.0;

    [ObservableProperty]
    private double _ContentOffsetY = 0.0;

    [ObservableProperty]
    private double _ContentWidth = 0.0;
    [ObservableProperty]
    private double _ContentHeight= 0.0;
    [ObservableProperty]
    private double _ContentViewportWidth = 0.0;
    [ObservableProperty]
    private double _ContentViewportHeight= 0.0;
}
