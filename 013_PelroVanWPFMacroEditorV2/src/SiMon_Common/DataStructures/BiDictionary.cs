/*
 * Keeps two dictionaries, one per direction, so each pair is stored twice and a lookup from either
 * side is a plain dictionary lookup. Add and both Remove methods change both maps together. When
 * key1 already exists, Add throws before anything is stored.
 */
using System.Collections;
using System.Diagnostics.CodeAnalysis;

namespace SiMon_Common.DataStructures
{
    /// <summary>
    /// Pairs of keys that can be looked up from either side
    /// </summary>
    public class BiDictionary<TKey1, TKey2> : IEnumerable<(TKey1, TKey2)> where TKey1 : notnull where TKey2 : notnull
    {
        private readonly Dictionary<TKey1, TKey2> _ByKey1 = [];
        private readonly Dictionary<TKey2, TKey1> _ByKey2 = [];

        public IEnumerable<TKey1> Key1s => _ByKey1.Keys;

        public IEnumerable<TKey2> Key2s => _ByKey2.Keys;

        /// <summary>
        /// Taken from the first map, which holds exactly one entry per pair while both maps are
        /// kept in step.
        /// </summary>
        public int Count => _ByKey1.Count;

        public void Add(TKey1 key1, TKey2 key2)
        {
            _ByKey1.Add(key1, key2);
            _ByKey2.Add(key2, key1);
        }

        public bool TryGetValueByKey1(TKey1 key1, [MaybeNullWhen(false)] out TKey2 key2) => _ByKey1.TryGetValue(key1, out key2);

        public bool TryGetValueByKey2(TKey2 key2, [MaybeNullWhen(false)] out TKey1 key1) => _ByKey2.TryGetValue(key2, out key1);

        public bool RemoveByKey1(TKey1 key1)
        {
            // The removed partner key taken from the first map is then used to remove the reverse
            // entry.
            if (!_ByKey1.Remove(key1, out TKey2? key2)) return false;
            _ByKey2.Remove(key2);
            return true;
        }

        public bool RemoveByKey2(TKey2 key2)
        {
            if (!_ByKey2.Remove(key2, out TKey1? key1)) return false;
            _ByKey1.Remove(key1);
            return true;
        }

        public void Clear()
        {
            _ByKey1.Clear();
            _ByKey2.Clear();
        }

        /// <summary>
        /// Pairs are enumerated in the order of the first map.
        /// </summary>
        public IEnumerator<(TKey1, TKey2)> GetEnumerator() => _ByKey1.Select(x => (x.Key, x.Value)).GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
