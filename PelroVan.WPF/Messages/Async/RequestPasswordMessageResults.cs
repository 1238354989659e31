/*
 * Reply to a password request: the password plus whether to remember it, or a cancellation.
 */
using PelroVan.WPF.Windows;

namespace PelroVan.WPF.Messages.Async;

public class RequestPasswordMessageResults
{
    /// <summary>
    /// Each access creates a new instance where Password is null and ShouldRemember is false.
    /// </summary>
    public static RequestPasswordMessageResults CancelledResult => new()
    {
        Cancelled = true
    };

    private RequestPasswordMessageResults()
    {
    }

    public RequestPasswordMessageResults(string password, bool shouldRemember)
    {
        Password = password;
        ShouldRemember = shouldRemember;
    }

    public string Password { get; }
    public bool ShouldRemember { get; }
    public bool Cancelled { get; private set; } = false;
}
