/*
 * Reflection helpers for enum values. One finds a value's position in the declared value list. The
 * others read an attribute from the field that backs an enum value and project it through a
 * selector. GetDescription is a thin wrapper that reads DescriptionAttribute this way.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;

namespace SiMon_Common.Extensions
{
	public static class EnumExtensions
	{
		/// <summary>
		/// Returns the position in the array from Enum.GetValues, not the numeric value, so for
		/// enum { A = 5, B = 10 } B gives 1. A value with no defined member gives -1.
		/// </summary>
		public static int GetEnumIndex<TEnum>(this TEnum enumValue) where TEnum : struct, Enum
		{
			EqualityComparer<TEnum> comparer = EqualityComparer<TEnum>.Default;
			TEnum[] values = (TEnum[])Enum.GetValues(typeof(TEnum));
			for (int i = 0; i < values.Length; i++)
			{
				TEnum value = values[i];
				if (comparer.Equals(value, enumValue))
				{
					return i;
				}
			}

			return -1;
		}

		/// <summary>
		/// Falls back to defaultValue when no DescriptionAttribute is found or when its Description
		/// is null.
		/// </summary>
		public static string GetDescription(this Enum enumeration, string defaultValue = "")
		{
			return enumeration.GetAttributeValue<DescriptionAttribute, string?>(x => x.Description) ?? defaultValue;
		}

		public static Expected GetAttributeValue<T, Expected>(this Enum enumeration, Func<T, Expected> expression, Expected defaultValue = default)
			where T : Attribute
		{
			// The field is found by the name ToString produces, so a combined or undefined value
			// has no matching field and yields defaultValue.
			MemberInfo? member = enumeration.GetType().GetMember(enumeration.ToString())
				.FirstOrDefault(member => member.MemberType == MemberTypes.Field);
			if (member is null)
			{
				return defaultValue;
			}

			// SingleOrDefault throws if the field carries more than one attribute of type T.
			T? attribute = member.GetCustomAttributes(typeof(T), false).Cast<T>().SingleOrDefault();
			if (attribute is null)
			{
				return defaultValue;
			}

			return expression(attribute);
		}
	}
}
