/*
 * Carries the source and target elements of a replace-with-placeholder event.
 */
using System;

namespace PelroVan.WPF.Controls;

public class ReplaceWithPlaceholderEventArgs : EventArgs
{
    public OrderableListElement Source { get; }

    public OrderableListElement? Target { get; }

    /// <summary>
    /// The constructor takes the target first, then the source.
    /// </summary>
    public ReplaceWithPlaceholderEventArgs(OrderableListElement target, OrderableListElement source)
    {
        Source = source;
        Target = target;
    }
}
