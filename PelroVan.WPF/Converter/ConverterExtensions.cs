/*
 * Tells whether a converter parameter is the string "invert" or "revert", ignoring case;
 * non-string parameters return false.
 */
namespace PelroVan.WPF.Converter;
public static class ConverterExtensions
{
    private static readonly HashSet<System.String> _InvertionParameter = ["invert", "revert"];

    public static Boolean IsInvertionParameter(Object parameter)
    {
        if (parameter is not System.String parameterString)
            return false;

        return _InvertionParameter.Any(x => x.Equals(parameterString, StringComparison.InvariantCultureIgnoreCase));
    }
}
