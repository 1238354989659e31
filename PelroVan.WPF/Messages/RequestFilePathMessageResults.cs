/*
 * Reply holding the chosen files or a cancellation.
 */
using System.Collections.Generic;

namespace PelroVan.WPF.Messages;

public class RequestFilePathMessageResults
{
    public static RequestFilePathMessageResults CancelledResult => new()
    {
        Cancelled = true
    };

    private RequestFilePathMessageResults() { }

    public RequestFilePathMessageResults(string filepath)
    {
        Filepaths.Add(filepath);
    }

    /// <summary>
    /// AddRange copies the items into the list, so later changes to the passed sequence do not
    /// reach Filepaths; a cancelled result keeps an empty list.
    /// </summary>
    public RequestFilePathMessageResults(IEnumerable<string> filepaths)
    {
        Filepaths.AddRange(filepaths);
    }

    public bool Cancelled { get; private set; }
    public List<string> Filepaths { get; } = [];
}
