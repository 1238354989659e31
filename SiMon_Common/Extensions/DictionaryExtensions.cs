using System;
using System.Collections.Generic;
using System.Linq;

namespace SiMon_Common.Extensions
{
	public static class DictionaryExtensions
	{
		/// <summary>
		/// Duplicate keys, whether from current or within collection itself, are skipped unless
		/// replaceExistingValues is true, in which case the last one wins.
		/// </summary>
		public static void AddRange<TKey, TValue>(this Dictionary<TKey, TValue> current,
		IEnumerable<TValue> collection,
		Func<TValue, TKey> keySelector,
		bool replaceExistingValues)
		{
			foreach (TValue item in collection)
			{
				TKey key = keySelector.Invoke(item);
				if (!current.TryAdd(key, item))
				{
					if (replaceExistingValues)
					{
						current[key] = item;
					}
				}
			}
		}

		public static void AddRange<TKey, TValue>(this Dictionary<TKey, TValue> current, IDictionary<TKey, TValue> other, bool replaceExistingValues)
		{
			foreach ((TKey key, TValue value) in other)
			{
				if (!current.TryAdd(key, value))
				{
					if (replaceExistingValues)
					{
						current[key] = value;
					}
				}
			}
		}

		/// <summary>
		/// The selector receives (key, existing, incoming); for example, summing gives {a:1} +
		/// {a:2} =&gt; a:3.
		/// </summary>
		public static void AddRange<TKey, TValue>(this Dictionary<TKey, TValue> current, IDictionary<TKey, TValue> other, Func<TKey, TValue, TValue, TValue> selector)
		{
			foreach ((TKey key, TValue value) in other)
			{
				if (!current.TryGetValue(key, out TValue existing))
				{
					current.Add(key, value);
					continue;
				}

				current[key] = selector.Invoke(key, existing, value);
			}
		}

		/// <summary>
		/// Returns a new dictionary and changes neither input. The important dictionary is copied
		/// last, so its values win on a shared key.
		/// </summary>
		public static IDictionary<TKey, TValue> Merge<TKey, TValue>(this Dictionary<TKey, TValue> current, IDictionary<TKey, TValue> other,
		bool useFirstDictionaryOnConflict)
		{
			Dictionary<TKey, TValue> result = [];//new resulting list

			//Determine order of dictionaries based on 'useFirstDictionaryOnConflict'
			IDictionary<TKey, TValue>
				importantDic = useFirstDictionaryOnConflict ? current : other;//Last items added overwrites
			IDictionary<TKey, TValue> secondaryDic = useFirstDictionaryOnConflict ? other : current;

			foreach (var item in secondaryDic)
			{
				result[item.Key] = item.Value;
			}

			foreach (var item in importantDic)
			{
				result[item.Key] = item.Value;
			}

			return result;
		}

		public static IDictionary<TKey, TValue> Merge<TKey, TValue>(this Dictionary<TKey, TValue> current, IDictionary<TKey, TValue> other,
		Func<TKey, TValue, TValue, TValue> selector)
		{
			HashSet<TKey>
				duplicatedKeys =
					current.Keys.Intersect(other.Keys)
						.ToHashSet();//Dictionary keys have to be unique; Intersect will select the unique elements for us
			// With no shared keys the order does not matter, so the plain merge is used.
			if (duplicatedKeys.Count == 0)
			{
				return current.Merge(other,
					true);//If there are no duplicated keys, we call Merge with 'useFirstDictionaryOnConflict' = true
			}

			// First-dictionary keys come first, then new keys from other, in that order.
			IEnumerable<TKey> allValues = current.Keys.Concat(other.Keys).Distinct();
			//Linq will lazy build a concatenate for all values and remove the duplicates
			Dictionary<TKey, TValue> result = [];//Create new dictionary to hold the results

			foreach (TKey key in allValues)
			{
				if (duplicatedKeys.Contains(key))//conflict to be used on for both dictionaries
				{
					result[key] = selector.Invoke(key, current[key], other[key]);
					continue;
				}

				if (current.TryGetValue(key, out TValue? valueFirst))//Not part of conflict, use value of first Dictionary
				{
					result[key] = valueFirst;
					continue;
				}

				if (other.TryGetValue(key, out TValue? valueSecond))//Not part of conflict, use value of second Dictionary
				{
					result[key] = valueSecond;
				}
			}

			return result;
		}
	}
}
