using MahApps.Metro.Controls;
using PelroVan.WPF.Interfaces.Services;

namespace PelroVan.WPF.Login.Services;

/// <summary>
/// Hands the window that hosts the selection screens to the view models that open controls in it.
/// </summary>
public class HostWindowService : IHostWindowService
{
    public HostWindowService(MetroWindow hostWindow)
    {
        HostWindow = hostWindow;
    }

    public MetroWindow HostWindow { get; }
}
