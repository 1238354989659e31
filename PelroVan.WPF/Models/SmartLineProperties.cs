/*
 * Records a straight, quadratic or cubic Bezier line, built through one of three factory methods.
 * Each factory sets Mode, the geometry and the path segment, then fills Points in the order start,
 * control points, end. The accessors read the start at index 0 and pick the end and control points
 * by Mode, so they depend on that order.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;

namespace PelroVan.WPF.Models;

/// <summary>
/// Represents the properties of a smart line.
/// </summary>
public class SmartLineProperties
{
	public List<Point> Points { get; } = new();
	public SmartLineMode Mode { get; init; }
	public Geometry Geometry { get; init; } = null!;
	public PathSegment PathSegment { get; init; } = null!;

	/// <summary>
	/// The private constructor means instances outside this class come only from the factories,
	/// which set Mode together with the matching Points layout.
	/// </summary>
	private SmartLineProperties() { }

	public static SmartLineProperties StraightLine(Point start, Point end, PathGeometry geometry, PathSegment pathSegment)
	{
		var smartLineProperties = new SmartLineProperties { Mode = SmartLineMode.Straight, Geometry = geometry, PathSegment = pathSegment };
		smartLineProperties.Points.Add(start);
		smartLineProperties.Points.Add(end);
		return smartLineProperties;
	}

	public static SmartLineProperties QuadraticBezier(Point start, Point controlPoint, Point end, PathGeometry geometry, PathSegment pathSegment)
	{
		var smartLineProperties = new SmartLineProperties { Mode = SmartLineMode.QuadraticBezier, Geometry = geometry, PathSegment = pathSegment };
		smartLineProperties.Points.Add(start);
		smartLineProperties.Points.Add(controlPoint);
		smartLineProperties.Points.Add(end);
		return smartLineProperties;
	}

	public static SmartLineProperties CubicBezier(Point start, Point controlPoint1, Point controlPoint2, Point end, PathGeometry geometry, PathSegment pathSegment)
	{
		var smartLineProperties = new SmartLineProperties { Mode = SmartLineMode.CubicBezier, Geometry = geometry, PathSegment = pathSegment };
		smartLineProperties.Points.Add(start);
		smartLineProperties.Points.Add(controlPoint1);
		smartLineProperties.Points.Add(controlPoint2);
		smartLineProperties.Points.Add(end);
		return smartLineProperties;
	}

	public Point GetStartPoint() => Points[0];

	/// <summary>
	/// The end sits at index 1, 2 or 3 for two, three or four stored points; any other Mode returns
	/// the default point (0,0) and skips the list.
	/// </summary>
	public Point GetEndPoint() => Mode switch
	{
		SmartLineMode.Straight => Points[1],
		SmartLineMode.QuadraticBezier => Points[2],
		SmartLineMode.CubicBezier => Points[3],
		_ => default
	};

	/// <summary>
	/// Only a quadratic line has a single control point, at index 1; other modes return the default
	/// point.
	/// </summary>
	public Point GetControlPoint() => Mode switch
	{
		SmartLineMode.QuadraticBezier => Points[1],
		_ => default
	};

	/// <summary>
	/// Only a cubic line has two control points, at indices 1 and 2; other modes return a pair of
	/// default points.
	/// </summary>
	public (Point ControlPoint1, Point ControlPoint2) GetControlPoints() => Mode switch
	{
		SmartLineMode.CubicBezier => (Points[1], Points[2]),
		_ => (default, default)
	};
}
