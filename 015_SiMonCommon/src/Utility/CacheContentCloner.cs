/*
 * Copies selected collections from one cache object into another by deep-cloning them through a
 * System.Text.Json round trip. Callers register getter/setter pairs with AddCollectionToClone.
 * Clone then runs every registered pair, in registration order, against the source cache captured
 * by the constructor. Each pair's SuccessOrError result is discarded, so a collection that fails
 * to clone stays as the target had it.
 */
using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Text.Json;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Utility;
public class CacheContentCloner<T>(T sourceCache)
    where T : clsCacheBase
{
    private List<ICollectionUpdate> _Updates = [];

    public void AddCollectionToClone<TCollection>(Func<T, IEnumerable<TCollection>> getter, Action<T, IEnumerable<TCollection>> setter)
    {

        CollectionUpdate<TCollection> collectionUpdate = new(getter, setter);

        _Updates.Add(collectionUpdate);
    }

    /// <summary>
    /// cacheConstructor is invoked once per call to supply the target cache.
    /// </summary>
    public T Clone(Func<T> cacheConstructor)
    {
        var newCache = cacheConstructor();
        return Clone(newCache);
    }

    public T Clone(T newCache)
    {
        foreach (var update in _Updates)
        {
            _ = update.Update(sourceCache, newCache);
        }
        return newCache;
    }

    private class CollectionUpdate<TCollection>(
        Func<T, IEnumerable<TCollection>> Getter,
        Action<T, IEnumerable<TCollection>> Setter) : ICollectionUpdate
    {
        public Func<T, IEnumerable<TCollection>> Getter { get; } = Getter;
        public Action<T, IEnumerable<TCollection>> Setter { get; } = Setter;

        /// <summary>
        /// Only what System.Text.Json serializes by default, public properties, survives the copy.
        /// The setter receives a new List, so the target shares no item instances with the source.
        /// </summary>
        public SuccessOrError Update(T sourceCache, T targetCache)
        {
            var items = Getter.Invoke(sourceCache);
            try
            {
                var serialized = JsonSerializer.Serialize(items);

                var cloned = JsonSerializer.Deserialize<List<TCollection>>(serialized);

                if (cloned == null)
                    return "Cloning produced no results".AsError(null);

                Setter.Invoke(targetCache, cloned);
            }
            catch (Exception ex)
            {
                return "Failed to clone collection".AsError(ex);
            }
            return new Success();
        }
    }

    private interface ICollectionUpdate
    {
        SuccessOrError Update(T sourceCache, T targetCache);
    }
}
