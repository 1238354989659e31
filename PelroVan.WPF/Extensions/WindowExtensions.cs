using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;

namespace PelroVan.WPF.Extensions;
public static class WindowExtensions
{
    /// <summary>
    /// DWMWINDOWATTRIBUTE enum for DWM window attributes.
    /// </summary>
    public enum DWMWINDOWATTRIBUTE : Int32
    {
        DWMWA_WINDOW_CORNER_PREFERENCE = 33
    }

    /// <summary>
    /// DWM_WINDOW_CORNER_PREFERENCE enum for corner preferences.
    /// </summary>
    public enum DWM_WINDOW_CORNER_PREFERENCE
    {
        DWMWCP_DEFAULT = 0,
        DWMWCP_DONOTROUND = 1,
        DWMWCP_ROUND = 2,
        DWMWCP_ROUNDSMALL = 3
    }

    /// <summary>
    /// Sets the rounded corners of the window based on the specified preference.
    /// </summary>
    /// <param name="window">The window to apply the rounded corners to.</param>
    public static void SetRoundedCorners(this Window window)
    {
        try
        {
            // EnsureHandle creates the native window if needed, so this can run before Show.
            IntPtr hWnd = new WindowInteropHelper(window).EnsureHandle();
            DWMWINDOWATTRIBUTE attribute = DWMWINDOWATTRIBUTE.DWMWA_WINDOW_CORNER_PREFERENCE;
            DWM_WINDOW_CORNER_PREFERENCE preference = DWM_WINDOW_CORNER_PREFERENCE.DWMWCP_ROUND;
            // The size is 4 bytes, which matches the Int32 base of the preference enum.
            DwmSetWindowAttribute(hWnd, attribute, ref preference, sizeof(Int32));
        }
        catch
        {
            return;
        }
    }

    [DllImport("dwmapi.dll", CharSet = CharSet.Unicode, PreserveSig = false)]
    internal static extern void DwmSetWindowAttribute(IntPtr hwnd, DWMWINDOWATTRIBUTE attribute, ref DWM_WINDOW_CORNER_PREFERENCE pvAttribute, UInt32 cbAttribute);
}
