/*
 * Converts colours between string, WPF Color, "#AARRGGBB" hex, OxyPlot OxyColor and
 * SolidColorBrush forms. Strings are parsed with WPF's ColorConverter or BrushConverter using the
 * invariant culture. A parse failure is logged through the shared logger instead of thrown, and
 * yields null for the nullable Color and hex results and transparent for the OxyColor and brush
 * results.
 */
using OxyPlot;
using SiMon_Classes;
using System.Windows.Media;

namespace PelroVan.WPF.Business
{
    public static class ColorParser
    {
        private static readonly ILogger _Logger = new clsSimpleLogger("ColorParser");

        public static string ParseStringColorToHex(string value)
        {
            Color? color = ParseStringColorToColor(value);
            if (color is null)
                return null;

            return ParseColorToHex((Color)color);
        }

        public static string ParseColorToHex(Color color)
        {
            // Alpha always comes first, e.g. opaque red (A=255, R=255, G=0, B=0) becomes
            // "#FFFF0000".
            return $"#{color.A:X2}{color.R:X2}{color.G:X2}{color.B:X2}";
        }

        public static Color? ParseStringColorToColor(string value)
        {
            try
            {
                // Accepts named colours and hex strings; unrecognised text throws here and is
                // logged, and the method returns null.
                return (Color?)new ColorConverter().ConvertFromInvariantString(value);
            }
            catch (System.Exception ex)
            {
                _Logger.LogError(ex);
            }

            return null;
        }

        public static OxyColor ColorToOxyColor(Color color)
        {
            return OxyColor.FromArgb(color.A, color.R, color.G, color.B);
        }

        public static SolidColorBrush ColorToSolidColorBrush(Color color)
        {
            return new SolidColorBrush(color);
        }

        public static OxyColor ParseStringColorToOxyColor(string value)
        {
            OxyColor resultColor = OxyColors.Transparent;

            try
            {
                // The default Color is all zeros, so an unparseable string gives
                // OxyColor.FromArgb(0, 0, 0, 0), which is fully transparent.
                Color color = new Color();
                var tmpColor = ParseStringColorToColor(value);

                if (tmpColor != null)
                    color = (Color)tmpColor;

                resultColor = OxyColor.FromArgb(color.A, color.R, color.G, color.B);
            }
            catch (System.Exception)
            {
                _Logger.LogError(new System.Exception("Fehler beim Konvertieren, " + value + " ist kein gueltiger Wert"));
            }

            return resultColor;
        }

        public static SolidColorBrush ParseStringColorToBrush(string value, byte? alpha = default)
        {
            SolidColorBrush result = Brushes.Transparent;

            try
            {
                result = new BrushConverter().ConvertFromInvariantString(value) as SolidColorBrush;

                // With an alpha the parsed RGB is kept and only the opacity replaced, e.g. "Red"
                // with alpha 128 gives A=128, R=255, G=0, B=0; without an alpha the converter's
                // brush is returned as is.
                if (alpha is not null)
                {
                    return new SolidColorBrush(new Color()
                    {
                        A = (byte)alpha,
                        B = result.Color.B,
                        G = result.Color.G,
                        R = result.Color.R
                    });
                }
            }
            catch (System.Exception)
            {
                _Logger.LogError(new System.Exception("Fehler beim Konvertieren, " + value + " ist kein gueltiger Wert"));
            }

            return result;
        }
    }
}
