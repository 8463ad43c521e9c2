namespace RenreNo.WPF;

/// <summary>
/// ForEach for any sequence (the cache's configuration lists are ObservableCollections).
/// </summary>
internal static class CollectionExtensions
{
    internal static void ForEach<T>(this IEnumerable<T> source, Action<T> action)
    {
        foreach (var item in source) action(item);
    }
}
