/*
 * Treats a double as zero when its absolute value is below a fixed tolerance.
 */
using System;

namespace SiMon_Common.Extensions
{
	public static class DoubleExtensions
	{
		private const double
			s_DOUBLE_EPSILON = 2.220446049250313e-15;

		public static bool IsZero(this double value)
		{
			return Math.Abs(value) < s_DOUBLE_EPSILON;
		}
	}
}
