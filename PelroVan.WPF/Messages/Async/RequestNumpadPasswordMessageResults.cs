/*
 * Reply to a numpad password request: either the entered password or a cancellation.
 */
using PelroVan.WPF.Windows;

namespace PelroVan.WPF.Messages.Async;

public class RequestNumpadPasswordMessageResults
{
    /// <summary>
    /// Built anew on each access, with Password left null.
    /// </summary>
    public static RequestNumpadPasswordMessageResults CancelledResult => new()
    {
        Cancelled = true
    };

    private RequestNumpadPasswordMessageResults()
    {
    }

    public RequestNumpadPasswordMessageResults(string password)
    {
        Password = password;
    }

    public string Password { get; }
    public bool Cancelled { get; private set; } = false;
}
