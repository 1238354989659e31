using CommunityToolkit.Mvvm.ComponentModel;

using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;

namespace PelroVan.WPF.Converter;
public partial class BoolToBrushMultiConverter : ObservableObject, IMultiValueConverter
{
    public Object? Convert(Object[] values, Type targetType, Object parameter, CultureInfo culture)
    {
        // Any non-Boolean input gets a fully transparent brush.
        if (!(values[0] is Boolean) || !(values[1] is Boolean))
            return this._InvisibleBackground;
        Boolean value0 = (Boolean)values[0];
        Boolean value1 = (Boolean)values[1];

        // (TRUE,TRUE): IsEnabled = True, IsVisible = True: Visible
        // (TRUE,FALSE): IsEnabled = True, IsVisible = False: Not visible
        // (FALSE,TRUE): IsEnabled = False, IsVisible = True: Visible
        // (FALSE,FALSE): IsEnabled = False, IsVisible = False: Not visible
        // only if combination (FALSE,TRUE) apply background to devices otherwise set transparency
        if (value0 == false && value1 == true)
        {
            // Only (false, true) gets a visible background. The DisabledBackgroundColor set by the
            // caller wins over the built-in grey.
            return DisabledBackgroundColor is not null ? this.DisabledBackgroundColor : this._DefaultDisabledBackgroundColor;
        }
        else
        {
            return this._InvisibleBackground;
        }
    }
    public Object[]? ConvertBack(Object value, Type[] targetTypes, Object parameter, CultureInfo culture) => null;

    /// <summary>
    /// Used as background for disabled and invisible (planned) devices
    /// </summary>
    [ObservableProperty]
    private SolidColorBrush? _DisabledBackgroundColor = null;

    /// <summary>
    /// Alpha 0 makes this brush fully transparent whatever its RGB.
    /// </summary>
    private readonly SolidColorBrush _InvisibleBackground = new SolidColorBrush(new Color { A = (Byte)0 });
    /// <summary>
    /// Grey 70/70/70 at alpha 128, about half opacity.
    /// </summary>
    private readonly SolidColorBrush _DefaultDisabledBackgroundColor = new SolidColorBrush(new Color { R = (Byte)70, G = (Byte)70, B = (Byte)70, A = (Byte)128 });
}
