/*
 * Wraps a point with a visibility flag, a preview flag and a list of neighbour points. Each
 * coordinate goes through its own function to give the display position. Both functions default to
 * identity, so the position equals the point unless a constructor supplies a function.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using CommunityToolkit.Mvvm.ComponentModel;

namespace PelroVan.WPF.Models;

public partial class DisplayPoint : ObservableObject
{
    [ObservableProperty]
    [NotifyPropertyChangedFor( nameof( PositionX ), nameof( PositionY ) )]
    private Point _Point;

    [ObservableProperty]
    private bool _IsVisible;

    [ObservableProperty]
    private bool _IsPreviewPointEnabled;

    /// <summary>
    /// Replacing an offset function raises a change only for the function itself; PositionX and
    /// PositionY are re-announced only when Point changes.
    /// </summary>
    [ObservableProperty]
    private Func<double, double> _XOffsetFunction = DefaultOffsetFunction;

    [ObservableProperty]
    private Func<double, double> _YOffsetFunction = DefaultOffsetFunction;

    public List<Point> NeighbourPoints { get; } = new List<Point>();

    public DisplayPoint( Point point )
    {
        Point = point;
    }

    /// <summary>
    /// Uses the same function on both axes, so v =&gt; v * 2 maps point (3, 4) to position (6, 8).
    /// </summary>
    public DisplayPoint( Point point, Func<double, double> offsetFunction )
    {
        Point           = point;
        XOffsetFunction = offsetFunction;
        YOffsetFunction = offsetFunction;
    }

    public DisplayPoint( Point point, Func<double, double> xOffsetFunction, Func<double, double> yOffsetFunction )
    {
        Point           = point;
        XOffsetFunction = xOffsetFunction;
        YOffsetFunction = yOffsetFunction;
    }

    public double PositionX => XOffsetFunction.Invoke( Point.X );
    public double PositionY => YOffsetFunction.Invoke( Point.Y );

    /// <summary>
    /// Refills the existing list instead of swapping it, so references to NeighbourPoints stay
    /// valid; this raises no change notification.
    /// </summary>
    public void UpdateNeighbours( List<Point> neighbourPoints )
    {
        NeighbourPoints.Clear();
        NeighbourPoints.AddRange( neighbourPoints );
    }

    private static double DefaultOffsetFunction( double value ) => value;
}
