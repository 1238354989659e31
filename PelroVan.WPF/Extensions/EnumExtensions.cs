/*
 * Returns an enum value's position in Enum.GetValues order, which is sorted by underlying value:
 * with A = 5 and B = 1, B gives 0.
 */
using System;
using System.Collections.Generic;

namespace PelroVan.WPF.Extensions;

public static class EnumExtensions
{
    public static int GetEnumIndex<TEnum>(this TEnum enumValue)
        where TEnum : struct, Enum
    {
        TEnum[] values = Enum.GetValues<TEnum>();

        EqualityComparer<TEnum> comparer = EqualityComparer<TEnum>.Default;

        for (int i = 0; i < values.Length; i++)
        {
            TEnum value = values[i];
            if (comparer.Equals(value, enumValue))
            {
                return i;
            }
        }

        // A value that is not defined in the enum, such as a cast 42, gives -1.
        return -1;
    }
}
