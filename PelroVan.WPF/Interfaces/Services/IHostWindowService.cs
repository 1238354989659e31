using MahApps.Metro.Controls;

namespace PelroVan.WPF.Interfaces.Services
{
    /// <summary>
    /// Gives view models the window that hosts them, so controls they create can show dialogs on it.
    /// </summary>
    public interface IHostWindowService
    {
        MetroWindow HostWindow { get; }
    }
}
