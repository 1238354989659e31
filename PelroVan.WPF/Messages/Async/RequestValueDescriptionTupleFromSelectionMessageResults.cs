/*
 * Reply to a pair selection, holding the chosen pairs or a cancellation.
 */
using PelroVan.WPF.Windows;
using System.Collections.Generic;

namespace PelroVan.WPF.Messages.Async;

public class RequestValueDescriptionTupleFromSelectionMessageResults
{
    /// <summary>
    /// SelectedValues stays null on this result.
    /// </summary>
    public static RequestValueDescriptionTupleFromSelectionMessageResults CancelledResult => new()
    {
        Cancelled = true
    };

    private RequestValueDescriptionTupleFromSelectionMessageResults()
    {
    }

    /// <summary>
    /// A single pick is wrapped in a one-element list, so single and multiple picks are read the
    /// same way.
    /// </summary>
    public RequestValueDescriptionTupleFromSelectionMessageResults((string, string) selectedValue)
    {
        SelectedValues = [selectedValue];
    }

    public RequestValueDescriptionTupleFromSelectionMessageResults(List<(string, string)> selectedValues)
    {
        SelectedValues = selectedValues;
    }

    public List<(string Value, string Description)> SelectedValues { get; }
    public bool Cancelled { get; private set; } = false;
}
