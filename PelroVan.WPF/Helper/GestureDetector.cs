using System.Windows;
using System.Windows.Input;

namespace PelroVan.WPF.Helper;

/// <summary>
/// Counts the touches on an element: one finger pans, two or more scale.
/// </summary>
public class GestureDetector
{
    private readonly HashSet<int> _Touches = [];

    public GestureDetector(UIElement element)
    {
        element.TouchDown += (s, e) => _Touches.Add(e.TouchDevice.Id);
        element.TouchUp += (s, e) => _Touches.Remove(e.TouchDevice.Id);
        element.LostTouchCapture += (s, e) => _Touches.Remove(e.TouchDevice.Id);
    }

    public bool IsScalingAllowed => _Touches.Count >= 2;

    public bool IsPanningAllowed => _Touches.Count == 1;
}
