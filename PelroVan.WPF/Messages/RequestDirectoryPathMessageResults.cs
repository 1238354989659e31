/*
 * Reply holding the chosen directories or a cancellation.
 */
using System.Collections.Generic;

namespace PelroVan.WPF.Messages;

public class RequestDirectoryPathMessageResults
{
    public static RequestDirectoryPathMessageResults CancelledResult => new()
    {
        Cancelled = true
    };

    private RequestDirectoryPathMessageResults() { }

    /// <summary>
    /// Filepaths is set to an empty list before this body runs, so Add and AddRange need no setup,
    /// and a cancelled result keeps the list empty.
    /// </summary>
    public RequestDirectoryPathMessageResults(string filepath)
    {
        Filepaths.Add(filepath);
    }

    public RequestDirectoryPathMessageResults(IEnumerable<string> filepaths)
    {
        Filepaths.AddRange(filepaths);
    }

    public bool Cancelled { get; private set; }
    public List<string> Filepaths { get; } = [];
}
