/*
 * Describes a snap target as a center point plus four arm points offset left, right, up and down.
 * The constructors take one size for every arm, one per axis, or one per side. CanSnap tests a
 * point against the horizontal and vertical lines through the center and returns the snapped
 * position and the axis used.
 */
using System;
using System.Windows;
using CommunityToolkit.Mvvm.ComponentModel;

namespace PelroVan.WPF.Models;

public class SnappingPoint : ObservableObject
{
	public SnappingPoint(Point centerPoint, double uniformSize)
	{
		CenterPoint = centerPoint;
		HorizontalPoint1 = new Point(centerPoint.X - uniformSize, centerPoint.Y);
		HorizontalPoint2 = new Point(centerPoint.X + uniformSize, centerPoint.Y);
		VerticalPoint1 = new Point(centerPoint.X, centerPoint.Y - uniformSize);
		VerticalPoint2 = new Point(centerPoint.X, centerPoint.Y + uniformSize);
	}

	public SnappingPoint(Point centerPoint, double horizontalSize, double verticalSize)
	{
		CenterPoint = centerPoint;
		HorizontalPoint1 = new Point(centerPoint.X - horizontalSize, centerPoint.Y);
		HorizontalPoint2 = new Point(centerPoint.X + horizontalSize, centerPoint.Y);
		VerticalPoint1 = new Point(centerPoint.X, centerPoint.Y - verticalSize);
		VerticalPoint2 = new Point(centerPoint.X, centerPoint.Y + verticalSize);
	}

	/// <summary>
	/// Left and top are subtracted from the center and right and bottom are added, so a center of
	/// (100,50) with left 10 gives HorizontalPoint1 (90,50).
	/// </summary>
	public SnappingPoint(Point centerPoint, double left, double top, double right, double bottom)
	{
		CenterPoint = centerPoint;
		HorizontalPoint1 = new Point(centerPoint.X - left, centerPoint.Y);
		HorizontalPoint2 = new Point(centerPoint.X + right, centerPoint.Y);
		VerticalPoint1 = new Point(centerPoint.X, centerPoint.Y - top);
		VerticalPoint2 = new Point(centerPoint.X, centerPoint.Y + bottom);
	}
	
	public Point CenterPoint { get; }
	public Point HorizontalPoint1 { get; }
	public Point HorizontalPoint2 { get; }
	public Point VerticalPoint1 { get; }
	public Point VerticalPoint2 { get; }

	/// <summary>
	/// Checks if a point can snap to any of the snappoints. If yes it returns true and the point its supposed to snap to and the direction
	/// If no it returns false, the default point and SnappingDirection.None
	/// </summary>
	public bool CanSnap(Point point, out Point snappingPoint, out SnappingDirection snappingDirection, double distance = 15)
	{
		var x = CenterPoint.X;
		var y = CenterPoint.Y;
		// The tolerance is inclusive on each axis separately, so with the default of 15 a point
		// exactly 15 units away along an axis still counts as close.
		var closeX = Math.Abs(point.X - x) <= distance;
		var closeY = Math.Abs(point.Y - y) <= distance;

		// Testing both axes first makes a point near the center snap to the center itself rather
		// than onto only one of the lines.
		if (closeX && closeY)
		{
			snappingPoint = CenterPoint;
			snappingDirection = SnappingDirection.HorizontalAndVertical;
			return true;
		}
		// Only Y is close, so X is kept and Y is aligned: with center (100,50) and point (140,58),
		// the result is (140,50) and Horizontal.
		if (closeY)
		{
			snappingPoint = new Point(point.X, y);
			snappingDirection = SnappingDirection.Horizontal;
			return true;
		}
		if (closeX)
		{
			snappingPoint = new Point(x, point.Y);
			snappingDirection = SnappingDirection.Vertical;
			return true;
		}
		snappingDirection = SnappingDirection.None;
		snappingPoint = default;
		return false;
	}
}
