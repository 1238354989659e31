/*
 * Reply to a colour request.
 */
using System.Windows.Media;

namespace PelroVan.WPF.Messages.Async;

public class RequestColorMessageResult
{
    /// <summary>
    /// Each access builds a new instance whose SelectedColor stays at the default Color, so check
    /// Cancelled before reading it.
    /// </summary>
    public static RequestColorMessageResult CancelledResult => new()
    {
        Cancelled = true
    };

    public RequestColorMessageResult(Color resultingColor)
    {
        SelectedColor = resultingColor;
    }

    private RequestColorMessageResult() { }

    public Color SelectedColor { get; }
    public bool Cancelled { get; private set; }
}
