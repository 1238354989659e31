/*
 * Helpers for ObservableCollection: one builds a clsDateString entry from a message, a priority
 * and an optional timestamp, and the other adds a sequence of items one by one.
 */
using SiMon_Classes;
using System.Collections.ObjectModel;

namespace SiMon_Common.Extensions
{
    public static class ObservableCollectionExtensions
    {
        public static void Add(this ObservableCollection<clsDateString> collection, string message, MessagePriority priority = MessagePriority.Information, DateTime? timestamp = null)
        {
            collection.Add(new clsDateString(message, timestamp, priority));
        }

        public static void AddRange<T>(this ObservableCollection<T> collection, IEnumerable<T> items)
        {
            // Each Add raises its own CollectionChanged event, so observers see one notification
            // per item rather than one batch.
            foreach (var item in items)
                collection.Add(item);
        }
    }
}
