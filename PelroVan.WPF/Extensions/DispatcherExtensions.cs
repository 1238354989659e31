using System.Windows;

namespace PelroVan.WPF.Extensions;

/// <summary>
/// Runs an action on the application's UI thread: at once when the caller is on it, or when
/// there is no application, else through its dispatcher.
/// </summary>
public static class DispatcherExtensions
{
    public static void OnDispatcherThread(this Action action)
    {
        var dispatcher = Application.Current?.Dispatcher;
        if (dispatcher is null || dispatcher.CheckAccess())
        {
            action();
            return;
        }

        dispatcher.Invoke(action);
    }

    public static async Task OnDispatcherThreadAsync(this Action action)
    {
        var dispatcher = Application.Current?.Dispatcher;
        if (dispatcher is null || dispatcher.CheckAccess())
        {
            action();
            return;
        }

        await dispatcher.InvokeAsync(action);
    }
}
