using System;
using System.Windows;

namespace PelroVan.WPF.Static
{
    /// <summary>
    /// Provides utility methods for calculating distances between points and segments in 2D space.
    /// </summary>
    /// <remarks>The Distances class offers static methods for performing Euclidean distance calculations
    /// between points and determining the closest point on a line segment from a given point. These methods are
    /// suitable for geometric computations, collision detection, and other scenarios involving spatial relationships
    /// between points and line segments.</remarks>
    public static class Distances
    {
        /// <summary>
        /// Calculates the distance between two points.
        /// </summary>
        /// <param name="p1">First point.</param>
        /// <param name="p2">Second point.</param>
        /// <returns>The distance between the first and second point.</returns>
        public static double Distance(Point p1, Point p2) => PointPoint(p1, p2);

        /// <summary>
        /// Calculates the Euclidean distance between two points.
        /// </summary>
        /// <param name="x1">x-coordinate of the first point.</param>
        /// <param name="y1">y-coordinate of the first point.</param>
        /// <param name="x2">x-coordinate of the second point.</param>
        /// <param name="y2">y-coordinate of the second point.</param>
        /// <returns>The distance between the points.</returns>
        public static double PointPoint(double x1, double y1, double x2, double y2)
        {
            // Each coordinate pair becomes a WPF Point, so both overloads share one formula; for
            // example (0,0) and (3,4) give 5.
            return PointPoint(new(x1, y1), new(x2, y2));
        }

        /// <summary>
        /// Calculates the Euclidean distance between two points.
        /// </summary>
        /// <param name="p1">First point ordinate.</param>
        /// <param name="p2">Second point ordinate.</param>
        /// <returns>The distance between the points.</returns>
        public static double PointPoint(Point p1, Point p2)
        {
            // The difference vector's Length is the square root of the summed squared differences,
            // so the argument order does not change the result.
            return Point.Subtract(p1, p2).Length;
        }

        /// <summary>
        /// Calculates the closest point on a segment from a given point.
        /// </summary>
        /// <param name="pt">The point.</param>
        /// <param name="p1">The first ordinate.</param>
        /// <param name="p2">The second ordinate.</param>
        /// <param name="closest">The point of the segment closest to the given point.</param>
        /// <returns>The distance to the closest point on the segment.</returns>
        public static double FindDistanceToSegment(
            Point pt, Point p1, Point p2, out Point closest)
        {
            double dx = p2.X - p1.X;
            double dy = p2.Y - p1.Y;
            // With equal endpoints the denominator of t would be zero, so a segment of zero length
            // is measured as a single point.
            if ((dx == 0) && (dy == 0))
            {
                // It's a point not a line segment.
                closest = p1;
                dx = pt.X - p1.X;
                dy = pt.Y - p1.Y;
                return Math.Sqrt((dx * dx) + (dy * dy));
            }

            // Calculate the t that minimizes the distance.
            double t = (((pt.X - p1.X) * dx) + ((pt.Y - p1.Y) * dy)) / ((dx * dx) + (dy * dy));

            // See if this represents one of the segment's
            // end points or a point in the middle.
            if (t < 0)
            {
                // A negative t falls before p1, so the distance is measured to p1 itself.
                closest = new(p1.X, p1.Y);
                dx = pt.X - p1.X;
                dy = pt.Y - p1.Y;
            }
            else if (t > 1)
            {
                // A t above 1 falls beyond p2, so the distance is measured to p2 itself.
                closest = new(p2.X, p2.Y);
                dx = pt.X - p2.X;
                dy = pt.Y - p2.Y;
            }
            else
            {
                // For the example above, closest is (4,0) and the distance is 3.
                closest = new(p1.X + (t * dx), p1.Y + (t * dy));
                dx = pt.X - closest.X;
                dy = pt.Y - closest.Y;
            }

            // The dx and dy values here have been reused to hold the offset from the closest
            // point, not the segment direction.
            return Math.Sqrt((dx * dx) + (dy * dy));
        }
    }
}
