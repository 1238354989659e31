/*
 * Maps a pair of Boolean binding values to one of four configurable Double values, one per
 * combination of the two flags; each value defaults to zero.
 */
using System.Globalization;
using System.Windows.Data;

namespace PelroVan.WPF.Converter;
public class BoolsToDoubleMultiConverter : IMultiValueConverter
{
    public Double TrueTrue { get; set; } = 0d;
    public Double TrueFalse { get; set; } = 0d;
    public Double FalseTrue { get; set; } = 0d;
    public Double FalseFalse { get; set; } = 0d;
    public Object Convert(Object[] values, Type targetType, Object parameter, CultureInfo culture)
    {
        Boolean firstValue, secondValue;
        // Fewer than two inputs, or a first or second input that is not a Boolean, yields 0 rather
        // than any of the four configured values.
        if (values.Length < 2)
            return 0d;

        Object v0 = values[0];
        if (v0 is Boolean f1)
            firstValue = f1;
        else
            return 0d;

        Object v1 = values[1];
        if (v1 is Boolean f2)
            secondValue = f2;
        else
            return 0d;

        if (firstValue && secondValue)
            return TrueTrue;
        else if (firstValue)
            return TrueFalse;
        else if (secondValue)
            return FalseTrue;
        else
            return FalseFalse;
    }

    public Object[] ConvertBack(Object value, Type[] targetTypes, Object parameter, CultureInfo culture) => throw new NotSupportedException();
}
