/*
 * Holds a line segment as two WPF points and measures its length as the Euclidean distance between
 * them.
 */
namespace System.Windows
{
	public struct SLine
	{
		public Point Point1 { get; set; }	
		public Point Point2 { get; set; }

		public SLine(Point point1, Point point2)
		{
			this.Point1 = point1;
			this.Point2 = point2;
		}

		public double Distance()
		{
			return Point.Subtract(this.Point1, this.Point2).Length;
		}
	}
}
