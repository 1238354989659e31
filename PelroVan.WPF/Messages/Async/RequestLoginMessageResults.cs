/*
 * Reply to a login request, holding either a username and password or a cancellation.
 */
using PelroVan.WPF.Windows;

namespace PelroVan.WPF.Messages.Async;

public class RequestLoginMessageResults
{
    /// <summary>
    /// Each access creates a new instance with Username and Password left null.
    /// </summary>
    public static RequestLoginMessageResults CancelledResult => new()
    {
        Cancelled = true
    };

    private RequestLoginMessageResults()
    {
    }

    public RequestLoginMessageResults(string username, string password)
    {
        Username = username;
        Password = password;
    }

    public string Username { get; }
    public string Password { get; }
    public bool Cancelled { get; private set; } = false;
}
