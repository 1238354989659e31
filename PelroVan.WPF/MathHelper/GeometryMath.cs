/*
 * Provides static 2D geometry helpers on WPF points: line parameters, linear interpolation,
 * distances, and rotation by 90 degrees to offset a point sideways from a line. It also covers
 * quadratic and cubic Bézier evaluation, length and closest-point search. Curve lengths are
 * approximated by summing chords between sampled points. Closest-point searches sample the curve
 * parameter on a grid, then recursively narrow the interval around the best sample. All Bézier
 * work goes through the two per-coordinate Bernstein formulas at the end, applied separately to X
 * and Y.
 */
using System.Windows;
using SiMon_Common.Extensions;

namespace PelroVan.WPF.MathHelper;

public static class GeometryMath
{
    /// <summary>
    /// Computes y = Slope·x + YIntercept through a and b. For example, (1,2) and (3,6) give slope
    /// 4/2 = 2 and intercept 2 − 1·2 = 0.
    /// </summary>
    public static LinearFunctionParameter GetLinearFunctionParameter(Point a, Point b)
    {
        var deltay = b.Y - a.Y;
        var deltax = b.X - a.X;
        // When both points share an X value, as judged by IsZero, slope and intercept are both
        // returned as 0. Callers must inspect Points to tell this case apart from a horizontal
        // line through the origin.
        if (deltax.IsZero())
        {
            const double yIntercept = 0;
            const double slope = 0;
            return new LinearFunctionParameter(yIntercept, slope, [a, b]);
        }

        double lineSlope = deltay / deltax;
        var lineYIntercept = a.Y - (a.X * lineSlope);

        return new LinearFunctionParameter(lineYIntercept, lineSlope, [a, b]);
    }

    /// <summary>
    /// Clamps the fraction to [0,1] and interpolates linearly. For example, 0.25 from (0,0) to
    /// (8,4) gives (2,1), and 1.7 is treated as 1 and gives b.
    /// </summary>
    public static Point CalculatePointBasedOnPercentageDistanceToA(Point a, Point b, double percentageDistance)
    {
        if (percentageDistance < 0)
            percentageDistance = 0;
        if (percentageDistance > 1)
            percentageDistance = 1;

        var distanceX = b.X - a.X;
        var distanceY = b.Y - a.Y;
        return new Point(a.X + (distanceX * percentageDistance), a.Y + (distanceY * percentageDistance));
    }

    public static double CalculateDistanceBetweenPoints(Point a, Point b)
    {
        return CalculateDistanceBetweenPoints(a.X, a.Y, b.X, b.Y);
    }

    /// <summary>
    /// Gives the Euclidean distance; (0,0) to (3,4) gives 5.
    /// </summary>
    public static double CalculateDistanceBetweenPoints(double x1, double y1, double x2, double y2)
    {
        return Math.Sqrt(Math.Pow(x1 - x2, 2) + Math.Pow(y1 - y2, 2));
    }

    /// <summary>
    /// Returns the point at the given distance from origin, perpendicular to the direction
    /// origin→linePointA. The direction is normalised first, so linePointA must differ from origin.
    /// Example: linePointA (1,0), origin (0,0), distance 2 with the default flag gives the unit
    /// vector (1,0). Rotating it by −90° gives (0,−1), and the result is (0,−2).
    /// </summary>
    public static Point MovePointPerpendicularToLine(Point linePointA, Point origin, double distance,
        bool pointShouldBeBelowLine = true)
    {
        var vectorX = linePointA.X - origin.X;
        var vectorY = linePointA.Y - origin.Y;
        var distancePointPointA = CalculateDistanceBetweenPoints(linePointA, origin);
        var vectorXNormed = vectorX / distancePointPointA;
        var vectorYNormed = vectorY / distancePointPointA;
        var resultVector = RotateVectorBy90Degree(vectorXNormed, vectorYNormed, pointShouldBeBelowLine);
        var resultPointX = resultVector.vectorX * distance + origin.X;
        var resultPointY = resultVector.vectorY * distance + origin.Y;
        return new Point(resultPointX, resultPointY);
    }

    public static (double vectorX, double vectorY) RotateVectorBy90Degree(double vectorX, double vectorY,
        bool clockwise = true)
    {
        return RotateVectorAroundPoint(vectorX, vectorY, 90, clockwise);
    }

    /// <summary>
    /// Applies the standard 2D rotation matrix. With clockwise set, the angle is negated, so (1,0)
    /// turned by 90 becomes (≈0,−1) and (0,1) becomes (≈1,0).
    /// </summary>
    public static (double vectorX, double vectorY) RotateVectorAroundPoint(double vectorX, double vectorY,
        double angleInDegree, bool clockwise = true)
    {
        if (clockwise)
        {
            angleInDegree = -angleInDegree; //depending on which rotation direction is defined as "clockwise"
        }

        var angleInRadian = angleInDegree * Math.PI / 180;
        var cosAngle = Math.Cos(angleInRadian);
        var sinAngle = Math.Sin(angleInRadian);
        var resultVectorX = vectorX * cosAngle - vectorY * sinAngle;
        var resultVectorY = vectorY * cosAngle + vectorX * sinAngle;
        return (resultVectorX, resultVectorY);
    }

    /// <summary>
    /// Throws when lowerEdge ≥ upperEdge, so a single-point range is rejected as well. Otherwise it
    /// clamps: 1.5 with the defaults returns 1 and −0.2 returns 0.
    /// </summary>
    public static double ClipToBoundaries(double value, double lowerEdge = 0, double upperEdge = 1)
    {
        if (lowerEdge >= upperEdge)
            throw new InvalidOperationException("Lower edge needs to be smaller than upper edge");

        if (value < lowerEdge)
            return lowerEdge;
        if (upperEdge < value)
            return upperEdge;
        return value;
    }

    /// <summary>
    /// Approximates arc length by summing straight chords between samples at t = i/ticks for i = 0
    /// up to the last integer ≤ ticks. The i = 0 sample is start itself and adds nothing. A zero
    /// ticks value becomes 1, which measures just the chord from start to end. A fractional ticks
    /// such as 2.5 stops at t = 0.8. A negative ticks value runs no iteration and returns 0.
    /// </summary>
    public static double QuadraticBezierCurveLength(Point start, Point controlPoint, Point end, double ticks = 100)
    {
        //http://gamedev.stackexchange.com/questions/5373/moving-ships-between-two-planets-along-a-bezier-missing-some-equations-for-acce/5427#5427
        var currentLength = 0.0;

        double previousX = start.X;
        double previousY = start.Y;

        if (ticks.IsZero())
            ticks = 1;

        for (var i = 0; i <= ticks; i++)
        {
            var linePosition = i / ticks;
            var stepX = CalculateQuadraticBezierCoordinate(linePosition, start.X, controlPoint.X, end.X);
            var stepY = CalculateQuadraticBezierCoordinate(linePosition, start.Y, controlPoint.Y, end.Y);
            currentLength += CalculateDistanceBetweenPoints(previousX, previousY, stepX, stepY);
            previousX = stepX;
            previousY = stepY;
        }

        return currentLength;
    }

    /// <summary>
    /// Uses the same chord-sum approximation and tick rules as the quadratic version, with the
    /// cubic formula.
    /// </summary>
    public static double CubicBezierCurveLength(Point start, Point controlPoint1, Point controlPoint2, Point end,
        double ticks = 100)
    {
        //http://gamedev.stackexchange.com/questions/5373/moving-ships-between-two-planets-along-a-bezier-missing-some-equations-for-acce/5427#5427
        var currentLength = 0.0;

        double previousX = start.X;
        double previousY = start.Y;

        if (ticks.IsZero())
            ticks = 1;

        for (var i = 0; i <= ticks; i++)
        {
            var linePosition = i / ticks;
            var stepX = CalculateCubicBezierCoordinate(linePosition, start.X, controlPoint1.X, controlPoint2.X, end.X);
            var stepY = CalculateCubicBezierCoordinate(linePosition, start.Y, controlPoint1.Y, controlPoint2.Y, end.Y);
            currentLength += CalculateDistanceBetweenPoints(previousX, previousY, stepX, stepY);
            previousX = stepX;
            previousY = stepY;
        }

        return currentLength;
    }

    /// <summary>
    /// Projects referencePoint onto the infinite line through start and end; start and end must
    /// differ for Normalize. After normalising, Vector.Multiply of two vectors is their dot
    /// product, which is the signed distance from start along the line. The result may therefore
    /// lie beyond either end. Example: start (0,0), end (10,0) and reference (3,5) give (3,0).
    /// </summary>
    public static Point FindClosestPointToStraightLine(Point start, Point end, Point referencePoint)
    {
        //https://stackoverflow.com/questions/45766847/how-to-find-the-closest-point-on-a-straight-line-given-another-point

        //AP = AB * APdotAB / ABdotAB
        var line = end - start;
        line.Normalize();
        var vectorStartToReferencePoint = referencePoint - start; // draw arrow start->referencePoint
        var distancePStart = Vector.Multiply(line, vectorStartToReferencePoint); // length A->P'
        return start + line * distancePStart;
    }

    public static Point FindClosestPointToQuadraticBezier(
        Point start,
        Point controlPoint,
        Point end,
        Point referencePoint,
        int slices, int iterations)
    {
        var relativeDistance = FindClosestRelativePositionToQuadraticBezier(start, controlPoint, end, referencePoint,
            slices, iterations);
        return QuadraticBezierCurvePosition(start, controlPoint, end, relativeDistance);
    }

    /// <summary>
    /// Unpacks the points and starts the recursive search over the full parameter range [0,1].
    /// </summary>
    public static double FindClosestRelativePositionToQuadraticBezier(
        Point start,
        Point controlPoint,
        Point end,
        Point referencePoint,
        int slices, int iterations)
    {
        double p0x = start.X,
            p0y = start.Y;
        double p1x = controlPoint.X,
            p1y = controlPoint.Y;
        double p2x = end.X,
            p2y = end.Y;

        return FindClosestRelativePositionToQuadraticBezier(
            iterations, referencePoint.X, referencePoint.Y, 0, 1,
            slices,
            p0x, p0y, p1x, p1y, p2x, p2y);
    }

    /// <summary>
    /// Each level samples t from start to end in steps of (end − start)/slices. It keeps the
    /// parameter with the smallest squared distance; skipping the square root keeps the same
    /// ordering. It then recurses on [bestT − step, bestT + step], clamped to [0,1]. When
    /// iterations reach 0, it returns the midpoint of the current interval, so iterations = 0 gives
    /// 0.5 without sampling. Example: with slices 10, the first step is 0.1. If the best t is 0.3,
    /// the next level searches [0.2,0.4] with step 0.02.
    /// </summary>
    private static double FindClosestRelativePositionToQuadraticBezier(int iterations, double fx, double fy,
        double start,
        double end, int slices,
        double x0, double y0,
        double x1, double y1,
        double x2, double y2)
    {
        if (iterations <= 0)
            return (start + end) / 2;
        var step = (end - start) / slices;
        var now = start;
        var nearestD2 = double.PositiveInfinity;
        var bestT = 0.0;
        while (now <= end)
        {
            var tx = CalculateQuadraticBezierCoordinate(now, x0, x1, x2);
            var ty = CalculateQuadraticBezierCoordinate(now, y0, y1, y2);
            var dx = tx - fx;
            var dy = ty - fy;
            dx = dx * dx;
            dy = dy * dy;
            var d2 = dx + dy;
            // The strict comparison keeps the earliest sample when distances tie.
            if (d2 < nearestD2)
            {
                nearestD2 = d2;
                bestT = now;
            }

            now += step;
        }

        // Each level shrinks the interval to at most 2/slices of its previous width, so more
        // iterations refine the answer geometrically.
        return FindClosestRelativePositionToQuadraticBezier(iterations - 1, fx, fy, Math.Max(bestT - step, 0),
            Math.Min(bestT + step, 1),
            slices, x0, y0, x1, y1, x2, y2);
    }

    public static Point FindClosestPointToCubicBezier(
        Point start,
        Point controlPoint1,
        Point controlPoint2,
        Point end,
        Point referencePoint,
        int slices, int iterations)
    {
        var relativeDistance = FindClosestRelativePositionToCubicBezier(start, controlPoint1, controlPoint2, end,
            referencePoint, slices, iterations);
        return CubicBezierCurvePosition(start, controlPoint1, controlPoint2, end, relativeDistance);
    }

    public static double FindClosestRelativePositionToCubicBezier(
        Point start,
        Point controlPoint1,
        Point controlPoint2,
        Point end,
        Point referencePoint,
        int slices, int iterations)
    {
        double p0x = start.X,
            p0y = start.Y;
        double p1x = controlPoint1.X,
            p1y = controlPoint1.Y;
        double p2x = controlPoint2.X,
            p2y = controlPoint2.Y;
        double p3x = end.X,
            p3y = end.Y;

        return FindClosestRelativePositionToCubicBezier(
            iterations, referencePoint.X, referencePoint.Y, 0, 1,
            slices,
            p0x, p0y, p1x, p1y, p2x, p2y, p3x, p3y);
    }

    /// <summary>
    /// Runs the same narrowing search as the quadratic overload, evaluating the cubic formula
    /// instead.
    /// </summary>
    private static double FindClosestRelativePositionToCubicBezier(int iterations, double fx, double fy,
        double start,
        double end, int slices,
        double x0, double y0,
        double x1, double y1,
        double x2, double y2, double x3, double y3)
    {
        if (iterations <= 0)
            return (start + end) / 2;
        var step = (end - start) / slices;
        var now = start;
        var nearestD2 = double.PositiveInfinity;
        var bestT = 0.0;
        while (now <= end)
        {
            var tx = CalculateCubicBezierCoordinate(now, x0, x1, x2, x3);
            var ty = CalculateCubicBezierCoordinate(now, y0, y1, y2, y3);
            var dx = tx - fx;
            var dy = ty - fy;
            dx = dx * dx;
            dy = dy * dy;
            var d2 = dx + dy;
            if (d2 < nearestD2)
            {
                nearestD2 = d2;
                bestT = now;
            }

            now += step;
        }

        return FindClosestRelativePositionToCubicBezier(iterations - 1, fx, fy, Math.Max(bestT - step, 0),
            Math.Min(bestT + step, 1), slices, x0,
            y0, x1, y1, x2, y2, x3, y3);
    }

    public static Point StraightLineCenter(Point start, Point end)
    {
        return CalculatePointBasedOnPercentageDistanceToA(start, end, 0.5);
    }

    /// <summary>
    /// Evaluates at parameter t = 0.5, which is generally not the point halfway along the curve's
    /// arc length.
    /// </summary>
    public static Point QuadraticBezierCurveCenter(Point start, Point controlPoint, Point end)
    {
        return QuadraticBezierCurvePosition(start, controlPoint, end, 0.5);
    }

    public static Point QuadraticBezierCurvePosition(Point start, Point controlPoint, Point end, double t)
    {
        var x = CalculateQuadraticBezierCoordinate(t, start.X, controlPoint.X, end.X);
        var y = CalculateQuadraticBezierCoordinate(t, start.Y, controlPoint.Y, end.Y);
        return new Point(x, y);
    }

    public static Point CubicBezierCurveCenter(Point start, Point controlPoint1, Point controlPoint2, Point end)
    {
        return CubicBezierCurvePosition(start, controlPoint1, controlPoint2, end, 0.5);
    }

    public static Point CubicBezierCurvePosition(Point start, Point controlPoint1, Point controlPoint2, Point end,
        double t)
    {
        var x = CalculateCubicBezierCoordinate(t, start.X, controlPoint1.X, controlPoint2.X, end.X);
        var y = CalculateCubicBezierCoordinate(t, start.Y, controlPoint1.Y, controlPoint2.Y, end.Y);
        return new Point(x, y);
    }

    /// <summary>
    /// Evaluates the quadratic Bernstein form (1−t)²p1 + 2t(1−t)p2 + t²p3 for one coordinate. t = 0
    /// gives p1 and t = 1 gives p3. For example, t = 0.5 with 0, 4, 0 gives 0 + 2 + 0 = 2.
    /// </summary>
    public static double CalculateQuadraticBezierCoordinate(double t, double p1, double p2, double p3)
    {
        return
            (Math.Pow((1 - t), 2) * p1) +
            (2 * t * (1 - t) * p2) +
            (Math.Pow(t, 2) * p3);
    }

    /// <summary>
    /// Evaluates the cubic Bernstein form for one coordinate. t is not clamped, so values outside
    /// [0,1] extrapolate past the end points. Example: t = 0.5 with 0, 0, 8, 8 gives 0 + 0 + 3 + 1
    /// = 4.
    /// </summary>
    public static double CalculateCubicBezierCoordinate(double t, double p1, double p2, double p3, double p4)
    {
        return
            Math.Pow((1 - t), 3) * p1 +
            3 * Math.Pow((1 - t), 2) * t * p2 +
            3 * (1 - t) * Math.Pow(t, 2) * p3 +
            Math.Pow(t, 3) * p4;
    }
}

/// <summary>
/// Holds the result of GetLinearFunctionParameter; Points contains the two input points in the
/// order a, b.
/// </summary>
public record LinearFunctionParameter(double YIntercept, double Slope, List<Point> Points);
