/*
 * Reply to a string selection, holding the chosen strings or a cancellation.
 */
using PelroVan.WPF.Windows;
using System.Collections.Generic;

namespace PelroVan.WPF.Messages.Async;

public class RequestValueFromSelectionMessageResults
{
    /// <summary>
    /// Each access makes a new instance whose SelectedValues is null.
    /// </summary>
    public static RequestValueFromSelectionMessageResults CancelledResult => new()
    {
        Cancelled = true
    };

    private RequestValueFromSelectionMessageResults()
    {
    }

    /// <summary>
    /// Wraps one choice in a one-element list, matching the shape of a multi-choice reply.
    /// </summary>
    public RequestValueFromSelectionMessageResults(string selectedValue)
    {
        SelectedValues = [selectedValue];
    }

    public RequestValueFromSelectionMessageResults(List<string> selectedValues)
    {
        SelectedValues = selectedValues;
    }

    public List<string> SelectedValues { get; }
    public bool Cancelled { get; private set; } = false;
}
