/*
 * Provides a thread-safe, string-keyed store over a ConcurrentDictionary, where TryGet and GetAll
 * are virtual so subclasses can change lookup and listing.
 */
namespace LorneRixClient;

internal class DictionaryStorage<T0> : IItemStorage<T0>
{
    protected readonly System.Collections.Concurrent.ConcurrentDictionary<string, T0> items;

    public DictionaryStorage()
    {
        items = new System.Collections.Concurrent.ConcurrentDictionary<string, T0>();
    }

    public virtual bool TryGet(string key, out T0 item)
    {
        return items.TryGetValue(key, out item);
    }

    /// <summary>
    /// Overwrites any item already stored under the key instead of keeping the first one.
    /// </summary>
    public void Add(string key, T0 item)
    {
        items[key] = item;
    }

    public bool TryRemove(string key, out T0 item)
    {
        return items.TryRemove(key, out item);
    }

    public virtual System.Collections.Generic.IList<T0> GetAll()
    {
        return System.Linq.Enumerable.ToList(items.Values);
    }
}
