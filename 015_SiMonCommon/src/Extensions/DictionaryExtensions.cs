/*
 * Combines dictionary entries in two ways: AddRange writes into the existing dictionary, from
 * values with a key selector, from keys with a value selector, or from another dictionary; Merge
 * builds a new Dictionary and leaves both inputs untouched. On a key clash, replaceExistingValues
 * or useFirstDictionaryOnConflict picks one side, while a selector receives the key plus both
 * values and returns the one to store. Each overload taking a concrete Dictionary only casts it
 * and calls the matching IDictionary overload.
 */
namespace SiMon_Common.Extensions;

public static class DictionaryExtensions
{
    /// <summary>
    /// Keys come from keySelector per value. With replaceExistingValues false the first value for a
    /// key wins, with true the last, including duplicates inside collection itself: values "a1" and
    /// "a2" both keyed "a" leave "a2" when true.
    /// </summary>
    public static void AddRange<TKey, TValue>(this IDictionary<TKey, TValue> current,
                                              IEnumerable<TValue> collection,
                                              Func<TValue, TKey> keySelector,
                                              bool replaceExistingValues)
        where TKey : notnull
    {
        foreach (var item in collection)
        {
            var key = keySelector.Invoke(item);
            if (!current.TryAdd(key, item))
            {
                if (replaceExistingValues)
                {
                    current[key] = item;
                }
            }
        }
    }

    /// <summary>
    /// The cast makes the call bind to the IDictionary overload; without it this more specific
    /// Dictionary overload would be chosen again and recurse forever.
    /// </summary>
    public static void AddRange<TKey, TValue>(this Dictionary<TKey, TValue> current,
                                              IEnumerable<TValue> collection,
                                              Func<TValue, TKey> keySelector,
                                              bool replaceExistingValues)
        where TKey : notnull =>
        AddRange((IDictionary<TKey, TValue>)current, collection, keySelector, replaceExistingValues);

    /// <summary>
    /// valueSelector runs for every key, even for keys whose existing value is then kept because
    /// replaceExistingValues is false.
    /// </summary>
    public static void AddRange<TKey, TValue>(this IDictionary<TKey, TValue> current,
                                              IEnumerable<TKey> keyCollection,
                                              Func<TKey, TValue> valueSelector,
                                              bool replaceExistingValues)
        where TKey : notnull
    {
        foreach (var key in keyCollection)
        {
            var value = valueSelector.Invoke(key);
            if (!current.TryAdd(key, value))
            {
                if (replaceExistingValues)
                {
                    current[key] = value;
                }
            }
        }
    }

    public static void AddRange<TKey, TValue>(this Dictionary<TKey, TValue> current,
                                              IEnumerable<TKey> keyCollection,
                                              Func<TKey, TValue> valueSelector,
                                              bool replaceExistingValues)
        where TKey : notnull =>
        AddRange((IDictionary<TKey, TValue>)current, keyCollection, valueSelector, replaceExistingValues);

    /// <summary>
    /// Each pair of other is copied; a key already in current is overwritten only when
    /// replaceExistingValues is true.
    /// </summary>
    public static void AddRange<TKey, TValue>(
        this IDictionary<TKey, TValue> current,
        IDictionary<TKey, TValue> other,
        bool replaceExistingValues)
        where TKey : notnull
    {
        foreach (var (key, value) in other)
        {
            if (!current.TryAdd(key, value))
            {
                if (replaceExistingValues)
                {
                    current[key] = value;
                }
            }
        }
    }

    public static void AddRange<TKey, TValue>(
        this Dictionary<TKey, TValue> current,
        IDictionary<TKey, TValue> other,
        bool replaceExistingValues)
        where TKey : notnull =>
        AddRange((IDictionary<TKey, TValue>)current, other, replaceExistingValues);

    /// <summary>
    /// Keys missing from current are added as they are; for a key already there, selector(key,
    /// current value, incoming value) decides what is stored, so with (k, a, b) =&gt; a + b, 2 and
    /// 3 store 5.
    /// </summary>
    public static void AddRange<TKey, TValue>(
        this IDictionary<TKey, TValue> current,
        IDictionary<TKey, TValue> other,
        Func<TKey, TValue, TValue, TValue> selector) where TKey : notnull
    {
        foreach (var (key, value) in other)
        {
            if (!current.TryGetValue(key, out var originalValue))
            {
                current.Add(key, value);
            }
            else
                current[key] = selector.Invoke(key, originalValue, value);
        }
    }

    public static void AddRange<TKey, TValue>(
        this Dictionary<TKey, TValue> current,
        IDictionary<TKey, TValue> other,
        Func<TKey, TValue, TValue, TValue> selector) where TKey : notnull =>
        AddRange((IDictionary<TKey, TValue>)current, other, selector);


    /// <summary>
    /// The result uses the default key comparer, whatever comparers the inputs use. The dictionary
    /// copied second overwrites clashing keys, so true makes current win: current {a:1} and other
    /// {a:2} give {a:1}, false gives {a:2}.
    /// </summary>
    public static IDictionary<TKey, TValue> Merge<TKey, TValue>(this IDictionary<TKey, TValue> current,
                                                                IDictionary<TKey, TValue> other,
                                                                bool useFirstDictionaryOnConflict) where TKey : notnull
    {
        var resultingDictionary = new Dictionary<TKey, TValue>();

        var firstSetting = useFirstDictionaryOnConflict ? other : current;

        var secondSetting = useFirstDictionaryOnConflict ? current : other;

        foreach (var keyValuePair in firstSetting)
        {
            var (key, value) = keyValuePair;
            resultingDictionary[key] = value;
        }

        foreach (var (key, value) in secondSetting)
        {
            resultingDictionary[key] = value;
        }

        return resultingDictionary;
    }

    public static IDictionary<TKey, TValue> Merge<TKey, TValue>(this Dictionary<TKey, TValue> current,
                                                                IDictionary<TKey, TValue> other,
                                                                bool useFirstDictionaryOnConflict)
        where TKey : notnull =>
        Merge((IDictionary<TKey, TValue>)current, other, useFirstDictionaryOnConflict);

    /// <summary>
    /// Shared keys get selector(key, current value, other value); every other key keeps its single
    /// value. Keys come in current's order, then other's new ones, since Distinct keeps first
    /// occurrences.
    /// </summary>
    public static IDictionary<TKey, TValue> Merge<TKey, TValue>(this IDictionary<TKey, TValue> current,
                                                                IDictionary<TKey, TValue> other,
                                                                Func<TKey, TValue, TValue, TValue> selector) where TKey : notnull
    {

        var commonKeys = current.Keys.Intersect(other.Keys).ToHashSet();

        // With no shared keys the conflict flag cannot matter, so the plain merge is reused and
        // selector is never called.
        if (commonKeys.Count == 0)
            return current.Merge(other, true);

        var allKeys = current.Keys.Concat(other.Keys).Distinct();

        var resultingDictionary = new Dictionary<TKey, TValue>();
        
        foreach (var key in allKeys)
        {
            if (commonKeys.Contains(key))
            {
                // Both lookups succeed because the key is in commonKeys.
                resultingDictionary[key] = selector.Invoke(key, current[key], other[key]);
            }
            else
            {
                // A key outside commonKeys lies in exactly one input, so exactly one branch
                // matches.
                if (current.TryGetValue(key, out var currentValue))
                {
                    resultingDictionary[key] = currentValue;
                }
                else if (other.TryGetValue(key, out var otherValue))
                {
                    resultingDictionary[key] = otherValue;
                }
            }
        }

        return resultingDictionary;
    }

    public static IDictionary<TKey, TValue> Merge<TKey, TValue>(this Dictionary<TKey, TValue> current,
                                                                IDictionary<TKey, TValue> other,
                                                                Func<TKey, TValue, TValue, TValue> selector)
        where TKey : notnull =>
        Merge((IDictionary<TKey, TValue>)current, other, selector);
}
