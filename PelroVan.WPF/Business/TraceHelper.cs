/*
 * Writes a collection to Trace as one joined string, with an optional header line first. A null or
 * empty collection writes nothing, and the separator defaults to a newline.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace PelroVan.WPF.Business
{
    public static class TraceHelper
    {
        public static void TraceCollection<T>(IEnumerable<T>? collectionToTrace, string? header = null, string? separator = null)
        {
            if (collectionToTrace is null || !collectionToTrace.Any())
            {
                return;
            }
            separator ??= Environment.NewLine;
            
            if (header is not null)
            {
                Trace.WriteLine(header);
            }
            Trace.WriteLine(string.Join(separator, collectionToTrace));
        }
    }
}
