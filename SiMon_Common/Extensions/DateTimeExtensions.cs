/*
 * True when the current local time minus the given time is at most the span.
 */
using System;

namespace SiMon_Common.Extensions
{
	public static class DateTimeExtensions
	{
		public static bool IsWithin(this DateTime dateTime, TimeSpan timeSpan)
		{
			return DateTime.Now - dateTime <= timeSpan;
		}
	}
}
