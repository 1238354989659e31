/*
 * Wraps a WPF Geometry as a collider with an observable Geometry property and a position fixed at
 * zero on both axes.
 */
using System.Windows.Media;
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Common.Models;

namespace PelroVan.WPF.Models;

public partial class PathCollider : Collider
{
	[ObservableProperty]
	private Geometry _Geometry;
	
	
	public override double PositionX => 0.0;
	
	public override double PositionY => 0.0;

	public PathCollider(Geometry geometry)
	{
		Geometry = geometry;
	}
}
