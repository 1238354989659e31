/*
 * Reply to a text input request.
 */
using PelroVan.WPF.Windows;

namespace PelroVan.WPF.Messages.Async;

public class RequestUserInputMessageResults
{
    /// <summary>
    /// Each access creates a new instance with Input left null, so test Cancelled first.
    /// </summary>
    public static RequestUserInputMessageResults CancelledResult => new()
    {
        Cancelled = true
    };

    private RequestUserInputMessageResults()
    {
    }

    public RequestUserInputMessageResults(string input)
    {
        Input = input;
    }

    public string Input { get; }
    public bool Cancelled { get; private set; } = false;
}
