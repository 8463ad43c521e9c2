/*
 * Adds to observable collections: a message wrapped as clsDateString with priority and optional
 * timestamp, or a sequence item by item.
 */
using System.Collections.ObjectModel;

using SiMon_Classes;

namespace SiMon_Common.Extensions;

public static class ObservableCollectionExtensions
{
    public static void Add(this ObservableCollection<clsDateString> collection, string message,
                           MessagePriority priority = MessagePriority.Default, DateTime? timestamp = null)
    {
        var logEntry = new clsDateString(message, timestamp, priority);
        collection.Add(logEntry);
    }

    public static void AddRange<T>(this ObservableCollection<T> collection, IEnumerable<T> items)
    {
        // Each Add raises its own CollectionChanged event.
        foreach (var item in items)
        {
            collection.Add(item);
        }
    }
}
