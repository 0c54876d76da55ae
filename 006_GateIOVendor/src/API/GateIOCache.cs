namespace GateIOVendor.API
{
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using Websocket.Models;

    /// <summary>
    /// Cache for GateIO instruments
    /// </summary>
    /// <typeparam name="T"></typeparam>
    internal class GateIOCache<T>
        where T : GateIOInstrumentObject
    {
        /// <summary>
        /// A plain Dictionary with no locking, so concurrent Enqueue and Items calls need outside
        /// synchronisation.
        /// </summary>
        readonly IDictionary<string, T> cache;

        /// <summary>
        /// Gets the number of cached items.
        /// </summary>
        public int PopulatedCounter => cache.Count;

        /// <summary>
        /// Initializes a new instance of the <see cref="GateIOCache{T}"/> class.
        /// </summary>
        public GateIOCache()
        {
            this.cache = new Dictionary<string, T>();
        }

        /// <summary>
        /// Enqueues the specified items.
        /// </summary>
        /// <param name="items">The items.</param>
        internal void Enqueue(IEnumerable<T> items)
        {
            // The first item seen for an id wins; later duplicates are ignored rather than
            // replacing it.
            foreach (var x in items)
                if (!this.cache.ContainsKey(x.GateIOInstrumentId))
                    this.cache[x.GateIOInstrumentId] = x;
        }

        /// <summary>
        /// Returns enumeration of the items in the queue.
        /// </summary>
        /// <returns>
        /// Enumeration of the items in the queue.
        /// </returns>
        public IEnumerable<T> Items()
        {
            // Returns a copied list, so callers can enumerate it while the cache is being filled.
            var list = new List<T>();
            foreach (var y in this.cache)
            {
                list.Add(y.Value);
            }
            return list;
        }
    }
}
