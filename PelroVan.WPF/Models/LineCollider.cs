/*
 * Describes a segment between two points with a radius, and exposes its endpoint coordinates and
 * diameter for binding. Its position overrides are fixed at zero, so the endpoint values are
 * absolute coordinates.
 */
using System.Windows;
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Common.Models;

namespace PelroVan.WPF.Models;

public partial class LineCollider : Collider
{
    [ObservableProperty]
    [NotifyPropertyChangedFor( nameof( X1 ), nameof( Y1 ) )]
    private Point _Start;

    [ObservableProperty]
    [NotifyPropertyChangedFor( nameof( X2 ), nameof( Y2 ) )]
    private Point _End;

    [ObservableProperty]
    private double _Radius;

    public double X1 => Start.X;
    public double Y1 => Start.Y;

    public double X2 => End.X;

    public double Y2 => End.Y;

    /// <summary>
    /// Twice the radius, so radius 3 gives 6.
    /// </summary>
    public double Size => Radius * 2;

    public override double PositionX => 0;
    public override double PositionY => 0;

    public LineCollider( Point start, Point end, double radius )
    {
        Start  = start;
        End    = end;
        Radius = radius;
    }
}
