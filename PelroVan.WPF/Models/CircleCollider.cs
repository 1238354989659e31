/*
 * Describes a circle by its center and radius, and works out its diameter, circumference, area and
 * the top-left corner of its bounding square for binding. Changing the center or the radius also
 * raises change notifications for the values derived from it.
 */
using System;
using System.Windows;
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Common.Models;

namespace PelroVan.WPF.Models;

public partial class CircleCollider : Collider
{
    [ObservableProperty]
    [NotifyPropertyChangedFor( nameof( PositionX ), nameof( PositionY ) )]
    private Point _CenterPoint;

    [ObservableProperty]
    [NotifyPropertyChangedFor( nameof( DisplaySize ), nameof( Circumference ), nameof( Area ) )]
    private double _Radius;

    public double DisplaySize => Radius * 2;

    public CircleCollider( Point centerPoint, double radius )
    {
        CenterPoint = centerPoint;
        Radius      = radius;
    }

    public CircleCollider( double centerX, double centerY, double radius )
    {
        CenterPoint = new Point( centerX, centerY );
        Radius      = radius;
    }

    public double Circumference => 2 * Radius * Math.PI;
    public double Area          => Math.Pow( Radius, 2 ) * Math.PI;

    /// <summary>
    /// This is the left edge of the bounding square. For example, center (10, 20) with radius 5
    /// gives PositionX 5, PositionY 15 and DisplaySize 10.
    /// </summary>
    public override double PositionX => CenterPoint.X - Radius;
    public override double PositionY => CenterPoint.Y - Radius;

    public override string ToString() => $"Center: {CenterPoint}, radius: {Radius}";
}
