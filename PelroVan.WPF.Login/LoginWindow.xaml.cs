/*
 * Shows a login window that first applies the chosen or current culture, then loads its XAML and
 * asks the desktop window manager for rounded corners. It hosts a LoginControl and subscribes to
 * its successful-login event. When that event fires, CloseAfterSuccessfulLogin is set to true and
 * the window closes; this file sets it nowhere else. On close, Window_Closed unsubscribes from the
 * control and calls its CleanUp.
 */
using System.ComponentModel;
using System.Globalization;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Media.Effects;
using System.Windows.Threading;
using CommunityToolkit.Mvvm.ComponentModel;
using MahApps.Metro.Controls;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using SiMon_Common;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using PelroVan.WPF.Login.Models;
using PelroVan.WPF.Login.Services;
using PelroVan.WPF.Login.Views;
using SiMon_Languages;

namespace PelroVan.WPF.Login;

/// <summary>
/// LoginWindow.xaml logic
/// </summary>
[INotifyPropertyChanged]
public partial class LoginWindow : MetroWindow
{
    #region Constructor

    /// <summary>
    /// With PreserveSig false, a failing HRESULT from this call surfaces as an exception, which the
    /// constructor swallows.
    /// </summary>
    [DllImport("dwmapi.dll", CharSet = CharSet.Unicode, PreserveSig = false)]
    internal static extern void DwmSetWindowAttribute(
        nint hwnd,
        DWMWINDOWATTRIBUTE attribute,
        ref DWM_WINDOW_CORNER_PREFERENCE pvAttribute,
        uint cbAttribute);

    public enum DWMWINDOWATTRIBUTE
    {
        DWMWA_WINDOW_CORNER_PREFERENCE = 33
    }

    // The DWM_WINDOW_CORNER_PREFERENCE values to set for a given window
    public enum DWM_WINDOW_CORNER_PREFERENCE
    {
        DWMWCP_DEFAULT = 0,
        DWMWCP_DONOTROUND = 1,
        DWMWCP_ROUND = 2,
        DWMWCP_ROUNDSMALL = 3
    }

    public LoginWindow(LoginOptions? options = null, ImageSource? iconSource = null, CultureInfo? initCulture = null,IConfiguration? configuration = null)
    {
        // Runs before InitializeComponent, so the thread culture, Language and resource culture
        // are in place when the XAML loads.
        SetCulture(initCulture);
        
        InitializeComponent();

        try
        {
            // EnsureHandle creates the Win32 handle before the window is shown, because DWM needs
            // a handle. Any failure in this block leaves the default corners.
            var handle = new WindowInteropHelper(GetWindow(this)!).EnsureHandle();
            var attribute = DWMWINDOWATTRIBUTE.DWMWA_WINDOW_CORNER_PREFERENCE;
            var preference = DWM_WINDOW_CORNER_PREFERENCE.DWMWCP_ROUND;
            // sizeof(uint) is 4 bytes, matching the int-backed enum passed by reference.
            DwmSetWindowAttribute(handle, attribute, ref preference, sizeof(uint));
        }
        catch
        {
            
        }

        // The control is given this window and the optional options and configuration.
        LoginControl = new LoginControl(this,options: options,configuration: configuration);
        LoginControl.SuccessfulUserLogin += LoginControl_SuccessfulUserLogin;

        if (iconSource != null)
        {
            Icon = iconSource;
            // The supplied icon is kept as the window icon but not drawn on the title bar.
            ShowIconOnTitleBar = false;
        }

        OnPropertyChanged(nameof(LoginControl));
    }

    private void SetCulture(CultureInfo? initCulture)
    {
        // A null culture falls back to CultureInfo.CurrentCulture.
        var culture = initCulture ?? CultureInfo.CurrentCulture;
        ILocalisationService.SetThreadCulture(culture);
        Language = XmlLanguage.GetLanguage(culture.Name);
        SiMon_Languages.Resources.Culture = culture;
    }

    #endregion Constructor

    #region Properties

    [ObservableProperty]
    private LoginControl _LoginControl;

    [ObservableProperty]
    private bool _CloseAfterSuccessfulLogin;

    #endregion Properties

    #region Event trigger

    private void LoginControl_SuccessfulUserLogin(object? sender,UserLoginAttemptMessage e)
    {
        // Set before Close, so Closing and Closed handlers already see true.
        CloseAfterSuccessfulLogin = true;
        Close();
    }

    private void Window_Closed(object sender,EventArgs e)
    {
        if (LoginControl == null)
            return;

        // Unsubscribes before CleanUp, so no further login event can call Close.
        LoginControl.SuccessfulUserLogin -= LoginControl_SuccessfulUserLogin;
        LoginControl.CleanUp();
    }

    #endregion Event trigger
}
