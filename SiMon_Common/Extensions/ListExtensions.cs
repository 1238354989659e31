/*
 * Clears a list in place and refills it from another list.
 */
using System.Collections.Generic;

namespace SiMon_Common.Extensions
{
	public static class ListExtensions
	{
		public static void ReplaceContent<T>(this List<T> ofList, List<T> withList)
		{
			ofList.Clear();
			ofList.AddRange(withList);
		}
	}
}
