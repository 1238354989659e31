/*
 * Chooses how to draw a connector between two points, builds its WPF geometry, and answers
 * geometric questions about the result. BuildSmartLine calls EvaluateSmartLineMode, which compares
 * the axis deltas and the distance against the threshold properties. It then calls one of the
 * static Create*Properties methods, which compute control points and wrap one segment in a
 * PathGeometry inside a SmartLineProperties. GetLineLength, CreateCollider, FindNearestPoint,
 * GetLinePosition and GetLineCenter read the mode, endpoints and control points back from that
 * SmartLineProperties and dispatch to GeometryMath. The instance properties (stroke, thresholds,
 * collision radius) are the only shared state, and the static overloads take the radius as an
 * argument instead.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using PelroVan.WPF.MathHelper;
using PelroVan.WPF.Models;
using SiMon_Common.Extensions;
using SiMon_Common.Models;
using System.Windows;
using System.Windows.Media;
using System.Windows.Shapes;

namespace PelroVan.WPF.Helper;

public partial class SmartLineBuilder : ObservableObject
{    
    #region Properties

    /// <summary>
    /// ObservableProperty generates a public Stroke property with change notification; it is read
    /// only when CreatePath builds a Path.
    /// </summary>
    [ObservableProperty] private Brush _Stroke = Brushes.Black;

    /// <summary>
    /// Line width copied onto each Path that CreatePath creates.
    /// </summary>
    [ObservableProperty] private double _StrokeThickness = 2;
    /// <summary>
    /// Minimum distance between start and end. Below it EvaluateSmartLineMode picks a straight line
    /// whatever the axis deltas are.
    /// </summary>
    [ObservableProperty] private double _StraightLineEllipticThresholdRadius = 50;

    /// <summary>
    /// If either the horizontal or the vertical delta is below this value, the line is drawn
    /// straight.
    /// </summary>
    [ObservableProperty] private double _ThresholdForStraightLine = 25;
    /// <summary>
    /// Checked only after the straight-line tests fail: if either axis delta is below this value a
    /// quadratic curve is used, otherwise a cubic one.
    /// </summary>
    [ObservableProperty] private double _ThresholdForQuadraticLine = 100;

    /// <summary>
    /// Radius of each collider made by the private overloads of the collider helpers; the static
    /// overloads take their own radius.
    /// </summary>
    [ObservableProperty] private double _CollisionRadius = 8;

    #endregion

    #region Methodes    

    /// <summary>
    /// The mode is decided with this instance's thresholds, but the geometry is built by static
    /// methods that read no instance property. Stroke and StrokeThickness only take effect when the
    /// result is passed to CreatePath.
    /// </summary>
    public SmartLineProperties BuildSmartLine(Point start, Point end)
    {
        var mode = EvaluateSmartLineMode(start, end);

        return mode switch
        {
            SmartLineMode.Straight => CreateStraightPathProperties(start, end),
            SmartLineMode.QuadraticBezier => CreateQuadraticBezierProperties(start, end),
            SmartLineMode.CubicBezier => CreateCubicBezierProperties(start, end),
            _ => CreateStraightPathProperties(start, end)
        };
    }

    /// <summary>
    /// Example with the default thresholds 25, 50 and 100. From (0,0) to (30,30) both deltas are
    /// 30, but the distance is about 42.4, below 50, so the result is Straight. To (200,60) the
    /// deltas are 200 and 60 and the distance is about 208.8; 60 is below 100, so QuadraticBezier.
    /// To (150,150) both deltas are 150, so CubicBezier.
    /// </summary>
    public SmartLineMode EvaluateSmartLineMode(Point start, Point end)
    {
        var dY = start.Y - end.Y;
        var dX = start.X - end.X;

        //Absolute differences
        var absDeltaY = Math.Abs(dY);
        var absDeltaX = Math.Abs(dX);

        // The distance test catches near points that pass the per-axis test: two deltas of 25 each
        // still put the points only about 35.4 apart, which is below 50.
        var distance = GeometryMath.CalculateDistanceBetweenPoints(start, end);

        // Creating StraightLine when either dY < threshold or dX < threshold, or distance < distanceThreshold
        // If node is too close to target, the curve will look very weird
        if ((absDeltaY < ThresholdForStraightLine || absDeltaX < ThresholdForStraightLine)
            || distance < (StraightLineEllipticThresholdRadius))
        {
            return SmartLineMode.Straight;
        }

        // Any line reaching here has both deltas at least ThresholdForStraightLine, so a quadratic
        // curve is chosen when the smaller delta lies between the two thresholds.
        if (absDeltaY < ThresholdForQuadraticLine || absDeltaX < ThresholdForQuadraticLine)
        {
            return SmartLineMode.QuadraticBezier;
        }

        return SmartLineMode.CubicBezier;
    }

    /// <summary>
    /// Builds a ready-to-draw Path with this builder's stroke and skips the mode choice, so the
    /// curve is quadratic even for points EvaluateSmartLineMode would draw straight.
    /// </summary>
    public Path CreateQuadraticBezierCurve(Point start, Point end)
    {
        //Calculating the point of bending
        var p3 = CreateQuadraticControlPoint(start, end);

        return CreateQuadraticBezierPath(start, p3, end);
    }

    /// <summary>
    /// Cubic counterpart of CreateQuadraticBezierCurve, using both computed control points.
    /// </summary>
    public Path CreateCubicBezierCurve(Point start, Point end)
    {
        //Calculating the point of bending
        (var p3, var p4) = CreateCubicControlPoints(start, end);

        return CreateCubicBezierPath(start, p3, p4, end);
    }

    /// <summary>
    /// The control point is moved sideways from the point GeometryMath gives at relative position
    /// 0.5 between start and end, by a distance that grows with how diagonal the line is. Example
    /// from (0,0) to (200,60): the ratio is 60/200 = 0.3, the distance is about 208.8 and half of
    /// it 104.4, so the move is about 31.3. A 45 degree line moves the full half distance.
    /// </summary>
    public static Point CreateQuadraticControlPoint(Point start, Point end)
    {
        //Creating the curve with following rule:
        // Calulate difference between Xp-1 and Xp-2 and between Yp-1 and Yp-2
        var dY = start.Y - end.Y;
        var dX = start.X - end.X;

        var absDeltaY = Math.Abs(dY);
        var absDeltaX = Math.Abs(dX);

        var minAbsValue = Math.Min(absDeltaX, absDeltaY);
        var maxAbsValue = Math.Max(absDeltaX, absDeltaY);

        // Both flags are also true when the delta is zero, so a horizontal or vertical line is
        // treated like one with a negative delta on that axis.
        var isY_Negative = Math.Sign(dY) <= 0;
        var isX_Negative = Math.Sign(dX) <= 0;

        //Logic to calculate bending point:
        var distance = GeometryMath.CalculateDistanceBetweenPoints(start, end);

        var halfDistance = distance / 2;
        // Ratio of the smaller to the larger axis delta, within 0..1; it is 0 for a purely
        // horizontal or vertical line. The 0.5 branch applies only when the larger delta counts as
        // zero under IsZero, as when start equals end and the division would be 0/0.
        var percentageMove =
            maxAbsValue.IsZero()
            ? 0.5 //Is a div0-exception
            : minAbsValue / maxAbsValue;

        // Bounds 1e-10 and 1 are passed with a ratio already in 0..1, so an axis-aligned line with
        // ratio 0 is the case this call is there to affect.
        var clippedPercentageMove = GeometryMath.ClipToBoundaries(percentageMove, 0.0000000001, 1);

        var distanceToMove = halfDistance * clippedPercentageMove;

        //Determine the X and Y delta move direction
        var yPosIsBigger = isY_Negative;
        // The side flag ends up true when exactly one of these holds: dY is zero or negative, or
        // dX is positive. From (0,0) to (200,60), dY is -60 and dX is -200, so the flag is true.
        // Swapping the endpoints gives dY 60 and dX 200, which is also true.
        if (!isX_Negative) yPosIsBigger = !yPosIsBigger;  // invert if X is positive

        var centerPoint = GeometryMath.CalculatePointBasedOnPercentageDistanceToA(start, end, 0.5);

        // GeometryMath receives start and the center point as the reference line, the move
        // distance and the side flag.
        return GeometryMath.MovePointPerpendicularToLine(start, centerPoint, distanceToMove, yPosIsBigger);
    }

    /// <summary>
    /// Uses the same delta ratio as the quadratic control point, but places two reference points
    /// along the line and moves them with opposite side flags.
    /// </summary>
    public static (Point controlPoint1, Point controlPoint2) CreateCubicControlPoints(Point start, Point end)
    {
        //Creating the curve with following rule:
        // Calulate difference between Xp-1 and Xp-2 and between Yp-1 and Yp-2
        var dY = start.Y - end.Y;
        var dX = start.X - end.X;

        var absDeltaY = Math.Abs(dY);
        var absDeltaX = Math.Abs(dX);

        var minAbsValue = Math.Min(absDeltaX, absDeltaY);
        var maxAbsValue = Math.Max(absDeltaX, absDeltaY);

        var isY_Negative = Math.Sign(dY) <= 0;
        var isX_Negative = Math.Sign(dX) <= 0;

        //Logic to calculate bending point:
        var distance = GeometryMath.CalculateDistanceBetweenPoints(start, end);

        var halfDistance = distance / 2;
        var percentageMove =
            maxAbsValue.IsZero()
            ? 0.5 //Is a div0-exception
            : minAbsValue / maxAbsValue;

        var clippedPercentageMove = GeometryMath.ClipToBoundaries(percentageMove, 0.0000000001, 1);
        // Halving keeps each reference point in the half of the line next to its own endpoint. A
        // 45 degree line (ratio 1) puts both at relative position 0.5; a ratio of 0.5 puts them at
        // 0.25 from start and 0.25 from end.
        var adjustedPercentageMove = clippedPercentageMove * 0.5;

        var calculationPoint1 = GeometryMath.CalculatePointBasedOnPercentageDistanceToA(start, end, adjustedPercentageMove);
        // Measured from end back toward start, so the two reference points mirror each other about
        // the center.
        var calculationPoint2 = GeometryMath.CalculatePointBasedOnPercentageDistanceToA(end, start, adjustedPercentageMove);

        //Determine the X and Y delta move direction
        var yPosIsBigger = !isY_Negative;
        // The flag starts from the opposite of the quadratic flag for the same deltas, then gets
        // the same inversion for a positive dX.
        if (!isX_Negative) yPosIsBigger = !yPosIsBigger; // invert if X is positive

        // Uses the unhalved ratio. For a 45 degree line from (0,0) to (150,150), each control
        // point moves about 106, half of the distance of about 212.1.
        var distanceToMove = halfDistance * clippedPercentageMove;

        var p3 = GeometryMath.MovePointPerpendicularToLine(start, calculationPoint1, distanceToMove, yPosIsBigger);
        // Both moves use start as the first point of the reference line, and p4 gets the negated
        // flag, so the two control points go to opposite sides.
        var p4 = GeometryMath.MovePointPerpendicularToLine(start, calculationPoint2, distanceToMove, !yPosIsBigger);

        return (p3, p4);
    }

    public static LineSegment CreateStraightLineSegment(Point end)
    {
        return new LineSegment(end, isStroked: true);
    }

    /// <summary>
    /// Builds the same single open figure that CreatePathGeometry would, here with a LineSegment,
    /// and records the segment next to the geometry in the result.
    /// </summary>
    public static SmartLineProperties CreateStraightPathProperties(Point start, Point end)
    {
        var lineSegment = CreateStraightLineSegment(end);

        var pathSegmentCollection = new PathSegmentCollection([lineSegment]);

        var pathFigure = new PathFigure(start, pathSegmentCollection, closed: false);
        var pathGeometry = new PathGeometry([pathFigure]);

        return SmartLineProperties.StraightLine(start, end, pathGeometry, lineSegment);
    }

    /// <summary>
    /// Stores start, control point, end, geometry and segment, so GetLineLength, the collider
    /// methods and the position queries can read the control point back.
    /// </summary>
    public static SmartLineProperties CreateQuadraticBezierProperties(Point start, Point end)
    {
        var controlPoint = CreateQuadraticControlPoint(start, end);
        var quadraticSegment = new QuadraticBezierSegment(controlPoint, end, isStroked: true);
        var pathGeometry = CreatePathGeometry(start, quadraticSegment);

        return SmartLineProperties.QuadraticBezier(start, controlPoint, end, pathGeometry, quadraticSegment);
    }

    /// <summary>
    /// Both control points are stored, for the same later queries as the quadratic case.
    /// </summary>
    public static SmartLineProperties CreateCubicBezierProperties(Point start, Point end)
    {
        (var controlPoint1, var controlPoint2) = CreateCubicControlPoints(start, end);
        var cubicSegment = new BezierSegment(controlPoint1, controlPoint2, end, isStroked: true);
        var pathGeometry = CreatePathGeometry(start, cubicSegment);

        return SmartLineProperties.CubicBezier(start, controlPoint1, controlPoint2, end, pathGeometry, cubicSegment);
    }

    /// <summary>
    /// Creates a fully populated PathGeometry with a single QuadraticBezierSegment from start to end,
    /// using the provided control point.
    /// </summary>
    /// <param name="start">Start point of the bezier curve.</param>
    /// <param name="controlPoint">Control point for the bezier curve.</param>
    /// <param name="end">End point of the bezier curve.</param>
    /// <returns>PathGeometry containing the quadratic bezier curve as a path figure.</returns>
    public static PathGeometry CreateQuadraticBezierPathGeometry(Point start, Point controlPoint, Point end)
    {
        var bezierSegment = new QuadraticBezierSegment(controlPoint, end, isStroked: true);
        var pathSegmentCollection = new PathSegmentCollection([bezierSegment]);
        var pathFigure = new PathFigure(start, pathSegmentCollection, closed: false);
        return new PathGeometry([pathFigure]);
    }

    /// <summary>
    /// Creates a PathGeometry for any PathSegment (e.g., LineSegment, QuadraticBezierSegment).
    /// The segment should start at 'start' and end at its intended endpoint.
    /// </summary>
    /// <param name="start">Start point of the path figure.</param>
    /// <param name="segment">PathSegment to use (e.g., LineSegment, QuadraticBezierSegment).</param>
    /// <returns>PathGeometry containing the given segment as a path figure.</returns>
    public static PathGeometry CreatePathGeometry(Point start, PathSegment segment)
    {
        var pathSegmentCollection = new PathSegmentCollection([segment]);
        // The figure is not closed, so only the segment itself is stroked.
        var pathFigure = new PathFigure(start, pathSegmentCollection, closed: false);
        return new PathGeometry([pathFigure]);
    }

    /// <summary>
    /// Returns only the segment, which holds no start point. The caller must put it in a figure
    /// that starts at the same start, or the computed control point will not match the drawn curve.
    /// </summary>
    public static QuadraticBezierSegment CreateQuadraticBezierSegment(Point start, Point end)
    {
        var p3 = CreateQuadraticControlPoint(start, end);
        return new QuadraticBezierSegment(p3, end, isStroked: true);
    }

    /// <summary>
    /// Creates a Path object that contains a quadratic bezier curve from start to end defined by a control point,
    /// drawn with the builder's Stroke and StrokeThickness.
    /// </summary>
    /// <param name="start">Start point of the curve.</param>
    /// <param name="controlPoint">The controll point of the curve. The midway point of the curve is moved towards this point.</param>
    /// <param name="end">End point of the curve.</param>
    /// <returns>An WPF-Path.</returns>
    public Path CreateQuadraticBezierPath(Point start, Point controlPoint, Point end)
    {
        var pathGeometry = CreateQuadraticBezierPathGeometry(start, controlPoint, end);
        return CreatePath(pathGeometry);
    }

    /// <summary>
    /// Creates a Path object that contains a cubic bezier curve from start to end defined by two control points,
    /// drawn with the builder's Stroke and StrokeThickness.
    /// </summary>
    /// <param name="start">Start point of the curve.</param>
    /// <param name="controlPoint1">The first Bezier control point.</param>
    /// <param name="controlPoint2">The second Bezier control point.</param>
    /// <param name="end">End point of the curve.</param>
    /// <returns>An WPF-Path.</returns>
    public Path CreateCubicBezierPath(Point start, Point controlPoint1, Point controlPoint2, Point end)
    {
        var pathGeometry = CreateCubicBezierPathGeometry(start, controlPoint1, controlPoint2, end);
        return CreatePath(pathGeometry);
    }

    /// <summary>
    /// Cubic counterpart of CreateQuadraticBezierPathGeometry, with the figure left open.
    /// </summary>
    public static PathGeometry CreateCubicBezierPathGeometry(Point start, Point controlPoint1, Point controlPoint2, Point end)
    {
        var bezierSegment = new BezierSegment(controlPoint1, controlPoint2, end, isStroked: true);

        var pathSegmentCollection = new PathSegmentCollection([bezierSegment]);
        var pathFigure = new PathFigure(start, pathSegmentCollection, closed: false);
        return new PathGeometry([pathFigure]);
    }

    /// <summary>
    /// Creates a BezierSegment with the given start and end points, automatically calculating the control points
    /// according to the same logic as CreateCubicControlPoints (assumes start and end are connected).
    /// </summary>
    /// <param name="start">Start point of the curve.</param>
    /// <param name="end">End point of the curve.</param>
    /// <returns>A BezierSegment with calculated control points.</returns>
    public static BezierSegment CreateCubicBezierSegment(Point start, Point end)
    {
        (var controlPoint1, var controlPoint2) = CreateCubicControlPoints(start, end);

        return new BezierSegment(controlPoint1, controlPoint2, end, isStroked: true);
    }

    /// <summary>
    /// Rendering needs only the stored geometry; the mode and control points are not used here.
    /// </summary>
    public Path CreatePath(SmartLineProperties properties) => CreatePath(properties.Geometry);
    /// <summary>
    /// Each call creates a new Path that reads Stroke and StrokeThickness at that moment. Assigning
    /// new values later does not change Paths already created.
    /// </summary>
    public Path CreatePath(Geometry geometry) => new()
    {
        Stroke = this.Stroke,
        StrokeThickness = this.StrokeThickness,
        Data = geometry
    };

    /// <summary>
    /// Straight lines use the point distance, and curves use GeometryMath's curve length with the
    /// stored control points. A mode outside the three known values gives 0.
    /// </summary>
    public static double GetLineLength(SmartLineProperties properties)
    {
        var start = properties.GetStartPoint();
        var end = properties.GetEndPoint();

        switch (properties.Mode)
        {
            case SmartLineMode.Straight:
                return GeometryMath.CalculateDistanceBetweenPoints(start, end);
            case SmartLineMode.QuadraticBezier:
                Point controlPoint = properties.GetControlPoint();
                return GeometryMath.QuadraticBezierCurveLength(start, controlPoint, end);
            case SmartLineMode.CubicBezier:
                (Point controlPoint1, Point controlPoint2) = properties.GetControlPoints();
                return GeometryMath.CubicBezierCurveLength(start, controlPoint1, controlPoint2, end);
            default:
                break;
        }

        return 0;
    }

    /// <summary>
    /// Only the straight case differs from CreateCollisionCircles: here it becomes one LineCollider
    /// with CollisionRadius. Curves become chains of circles in both methods.
    /// </summary>
    public List<Collider> CreateCollider(SmartLineProperties properties)
    {
        var start = properties.GetStartPoint();
        var end = properties.GetEndPoint();

        var collider = new List<Collider>();

        switch (properties.Mode)
        {
            case SmartLineMode.Straight:
                AddColliderForStraightLine(collider, start, end);
                break;
            case SmartLineMode.QuadraticBezier:
                var controlPoint = properties.GetControlPoint();
                AddColliderForQuadraticBezier(collider, start, controlPoint, end);
                break;
            case SmartLineMode.CubicBezier:
                (var cp1, var cp2) = properties.GetControlPoints();
                AddColliderForCubicBezier(collider, start, cp1, cp2, end);
                break;
            default:
                break;
        }

        return collider;
    }

    /// <summary>
    /// Covers straight lines with circles as well, so every known mode yields only CircleColliders.
    /// The list stays empty for an unknown mode.
    /// </summary>
    public List<Collider> CreateCollisionCircles(SmartLineProperties properties)
    {
        var start = properties.GetStartPoint();
        var end = properties.GetEndPoint();

        var collider = new List<Collider>();

        switch (properties.Mode)
        {
            case SmartLineMode.Straight:
                AddCollisionCirclesForStraightLine(collider, start, end);
                break;
            case SmartLineMode.QuadraticBezier:
                var controlPoint = properties.GetControlPoint();
                AddColliderForQuadraticBezier(collider, start, controlPoint, end);
                break;
            case SmartLineMode.CubicBezier:
                (var cp1, var cp2) = properties.GetControlPoints();
                AddColliderForCubicBezier(collider, start, cp1, cp2, end);
                break;
            default:
                break;
        }

        return collider;
    }

    /// <summary>
    /// slices and iteration go only to the curve searches; a straight line uses GeometryMath's
    /// direct closest-point call. An unknown mode returns default(Point), which is (0,0) and looks
    /// the same as a real result at the origin.
    /// </summary>
    public static Point FindNearestPoint(SmartLineProperties properties, Point referencePoint, int slices = 100, int iteration = 3)
    {
        var start = properties.GetStartPoint();
        var end = properties.GetEndPoint();

        switch (properties.Mode)
        {
            case SmartLineMode.Straight:
                return FindClosestPointToStraightLine(start, end, referencePoint);
            case SmartLineMode.QuadraticBezier:
                var controlPoint = properties.GetControlPoint();
                return GeometryMath.FindClosestPointToQuadraticBezier(start, controlPoint, end, referencePoint, slices, iteration);
            case SmartLineMode.CubicBezier:
                (var cp1, var cp2) = properties.GetControlPoints();
                return GeometryMath.FindClosestPointToCubicBezier(start, cp1, cp2, end, referencePoint, slices, iteration);
            default:
                break;
        }
        return default;
    }

    public static Point FindClosestPointToStraightLine(Point start, Point end, Point referencePoint)
    {
        return GeometryMath.FindClosestPointToStraightLine(start, end, referencePoint);
    }

    /// <summary>
    /// Returns a relative position along the curve as a double, making the same call as
    /// FindClosestRelativePositionForQuadraticBezier with 100 slices and 3 iterations.
    /// </summary>
    public static double FindClosestPointToQuadraticBezier(Point start, Point controlPoint, Point end, Point referencePoint)
    {
        return GeometryMath.FindClosestRelativePositionToQuadraticBezier(start, controlPoint, end, referencePoint, 100, 3);
    }

    public static double FindClosestRelativePositionForQuadraticBezier(Point start, Point controlPoint, Point end, Point referencePoint)
    {
        return GeometryMath.FindClosestRelativePositionToQuadraticBezier(start, controlPoint, end, referencePoint, 100, 3);
    }

    /// <summary>
    /// Cubic counterpart with the same fixed 100 slices and 3 iterations.
    /// </summary>
    public static double FindClosestRelativePositionForCubicBezier(Point start, Point controlPoint1, Point controlPoint2, Point end, Point referencePoint)
    {
        return GeometryMath.FindClosestRelativePositionToCubicBezier(start, controlPoint1, controlPoint2, end, referencePoint, 100, 3);
    }

    /// <summary>
    /// Static overload for callers with their own radius; the private overload below uses
    /// CollisionRadius.
    /// </summary>
    public static void AddColliderForStraightLine(List<Collider> collider, Point start, Point end, double radius)
    {
        collider.Add(new LineCollider(start, end, radius));
    }

    private void AddColliderForStraightLine(List<Collider> collider, Point start, Point end)
    {
        collider.Add(new LineCollider(start, end, CollisionRadius));
    }

    private void AddCollisionCirclesForStraightLine(List<Collider> collider, Point start, Point end)
    {
        AddCollisionCirclesForStraightLine(collider, start, end, CollisionRadius);
    }

    /// <summary>
    /// Places circles of the given radius at the start, at evenly spaced relative positions, and at
    /// the end. Example: length 40 and radius 8 give sliceCount 5, so i runs 0 to 4 at positions 0,
    /// 0.2, 0.4, 0.6 and 0.8. With the start and end circles the list gains 7 circles, and the
    /// first two sit at the same point.
    /// </summary>
    public static void AddCollisionCirclesForStraightLine(List<Collider> collider, Point start, Point end, double radius)
    {
        collider.Add(new CircleCollider(start, radius));

        double length = GeometryMath.CalculateDistanceBetweenPoints(start, end);
        // sliceCount is generally fractional. Length 42 and radius 8 give 5.25, so i runs to 5 and
        // the last sampled position is 5/5.25, about 0.95, before the end circle.
        double sliceCount = length / radius;

        // For a zero-length line sliceCount is 0 and the loop is skipped, leaving one start circle
        // and one end circle at the same point.
        for (int i = 0; i < sliceCount; i++)
        {
            double relativePosition = i / sliceCount;
            Point currentPosition = GeometryMath.CalculatePointBasedOnPercentageDistanceToA(start, end, relativePosition);
            collider.Add(new CircleCollider(currentPosition, radius));
        }

        // Added separately because the loop stays below relative position 1 and never samples the
        // end itself.
        collider.Add(new CircleCollider(end, radius));
    }

    private void AddColliderForQuadraticBezier(List<Collider> collider, Point start, Point controlPoint, Point end)
    {
        AddColliderForQuadraticBezier(collider, start, controlPoint, end, CollisionRadius);
    }

    /// <summary>
    /// Same scheme as the straight line, but the count comes from the curve length and each
    /// position is evaluated per coordinate with the quadratic Bezier formula. Circles are evenly
    /// spaced in the curve parameter, not in distance along the curve, so gaps along the curve can
    /// differ from radius.
    /// </summary>
    public static void AddColliderForQuadraticBezier(List<Collider> collider, Point start, Point controlPoint, Point end, double radius)
    {
        collider.Add(new CircleCollider(start, radius));

        double length = GeometryMath.QuadraticBezierCurveLength(start, controlPoint, end);
        // A longer curve gets more circles for the same radius, about one per radius of curve
        // length.
        double sliceCount = length / radius;

        for (int i = 0; i < sliceCount; i++)
        {
            double relativePosition = i / sliceCount;

            double currentPositionX = GeometryMath.CalculateQuadraticBezierCoordinate(relativePosition, start.X, controlPoint.X, end.X);
            double currentPositionY = GeometryMath.CalculateQuadraticBezierCoordinate(relativePosition, start.Y, controlPoint.Y, end.Y);
            collider.Add(new CircleCollider(currentPositionX, currentPositionY, radius));
        }

        collider.Add(new CircleCollider(end, radius));
    }

    private void AddColliderForCubicBezier(List<Collider> collider, Point start, Point controlPoint1, Point controlPoint2, Point end)
    {
        AddColliderForCubicBezier(collider, start, controlPoint1, controlPoint2, end, CollisionRadius);
    }

    /// <summary>
    /// Cubic version of the same scheme, sampling each coordinate with both control points.
    /// </summary>
    public static void AddColliderForCubicBezier(List<Collider> collider, Point start, Point controlPoint1, Point controlPoint2, Point end, double radius)
    {
        collider.Add(new CircleCollider(start, radius));

        double length = GeometryMath.CubicBezierCurveLength(start, controlPoint1, controlPoint2, end);
        double sliceCount = length / radius;
    
        for (int i = 0; i < sliceCount; i++)
        {
            double relativePosition = i / sliceCount;

            double currentPositionX = GeometryMath.CalculateCubicBezierCoordinate(relativePosition, start.X, controlPoint1.X, controlPoint2.X, end.X);
            double currentPositionY = GeometryMath.CalculateCubicBezierCoordinate(relativePosition, start.Y, controlPoint1.Y, controlPoint2.Y, end.Y);
            collider.Add(new CircleCollider(currentPositionX, currentPositionY, radius));
        }

        collider.Add(new CircleCollider(end, radius));
    }

    /// <summary>
    /// relativePosition is passed on without any range check. An unknown mode returns
    /// default(Point), which is (0,0).
    /// </summary>
    public static Point GetLinePosition(SmartLineProperties properties, double relativePosition)
    {
        var start = properties.GetStartPoint();
        var end = properties.GetEndPoint();

        switch (properties.Mode)
        {
            case SmartLineMode.Straight:
                return GeometryMath.CalculatePointBasedOnPercentageDistanceToA(start, end, relativePosition);
            case SmartLineMode.QuadraticBezier:
                Point controlPoint = properties.GetControlPoint();
                return GeometryMath.QuadraticBezierCurvePosition(start, controlPoint, end, relativePosition);
            case SmartLineMode.CubicBezier:
                (Point controlPoint1, Point controlPoint2) = properties.GetControlPoints();
                return GeometryMath.CubicBezierCurvePosition(start, controlPoint1, controlPoint2, end, relativePosition);
            default:
                break;
        }

        return default;
    }

    /// <summary>
    /// The center for each mode comes from GeometryMath; an unknown mode returns default(Point),
    /// which is (0,0).
    /// </summary>
    public static Point GetLineCenter(SmartLineProperties properties)
    {
        var start = properties.GetStartPoint();
        var end = properties.GetEndPoint();

        switch (properties.Mode)
        {
            case SmartLineMode.Straight:
                return GeometryMath.StraightLineCenter(start, end);
            case SmartLineMode.QuadraticBezier:
                Point controlPoint = properties.GetControlPoint();
                return GeometryMath.QuadraticBezierCurveCenter(start, controlPoint, end);
            case SmartLineMode.CubicBezier:
                (Point controlPoint1, Point controlPoint2) = properties.GetControlPoints();
                return GeometryMath.CubicBezierCurveCenter(start, controlPoint1, controlPoint2, end);
            default:
                break;
        }

        return default;
    }

    #endregion
}
