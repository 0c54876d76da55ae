/*
 * Holds trading objects in a two-level map, keyed first by category and then by id, so there is at
 * most one item per id in each category. Add and both Remove overloads change the map under one
 * lock. They create an inner map on the first add for a category and drop it once it empties.
 * TryGet and enumeration read without the lock.
 */
using System.Collections;
using System.Collections.Concurrent;
using BybitV5API.API.Models;

namespace BybitV5Vendor.Internal;

internal class TradingObjectCache<TCategory, TId, TItem> : IDisposable, IEnumerable<TItem>
  where TItem : class, IBybitTradingObject<TCategory, TId> {
  public TradingObjectCache() => _itemsByCategory = new ConcurrentDictionary<TCategory, IDictionary<TId, TItem>>();

  private readonly IDictionary<TCategory, IDictionary<TId, TItem>> _itemsByCategory;

  private readonly object _sync = new object();

  internal void Add(TItem item) {
    // The check and the insert are two separate steps, so they run under a lock to keep two threads
    // adding to a new category from each creating a map.
    lock(_sync) {
      if(!_itemsByCategory.TryGetValue(item.Category, out var items)) {
        _itemsByCategory[item.Category] = items = new ConcurrentDictionary<TId, TItem>();
      }

      // The indexer replaces an item with the same id instead of throwing.
      items[item.Id] = item;
    }
  }

  internal void Remove(TItem item) {
    lock(_sync) {
      if(!_itemsByCategory.TryGetValue(item.Category, out var items)) {
        return;
      }

      items.Remove(item.Id);

      // Dropping the emptied inner map means a later Add builds a fresh one.
      if(items.Count == 0) {
        _itemsByCategory.Remove(item.Category);
      }
    }
  }

  internal bool TryGet(TCategory category, TId id, out TItem item) {
    item = default;

    // When the category is absent, the out value keeps the default set above.
    return _itemsByCategory.TryGetValue(category, out var items) && items.TryGetValue(id, out item);
  }

  internal bool Remove(TCategory category, TId id) {
    lock(_sync) {
      if(!_itemsByCategory.TryGetValue(category, out var items)) {
        return false;
      }

      if(!items.Remove(id)) {
        return false;
      }

      // Once the id is removed and its category empties, the result comes from removing the
      // category entry.
      return items.Count != 0 || _itemsByCategory.Remove(category);
    }
  }

  /// <summary>
  /// The iteration runs lazily and without the lock, so concurrent adds or removes may or may not
  /// show up.
  /// </summary>
  public IEnumerator<TItem> GetEnumerator() {
    foreach(var items in _itemsByCategory.Values) {
      foreach(var item in items.Values) {
        yield return item;
      }
    }
  }

  IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

  public void Dispose() => _itemsByCategory.Clear();
}
