using com.dxfeed.api.candle;
using DxFeedVendor.API;
using DxFeedVendor.API.Models;

using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;

namespace DxFeedVendor
{
    /// <summary>
    /// Provides management and access to candle subscriptions for a specific symbol, including the
    /// ability to add, remove, and query subscribers and their subscription types.
    /// </summary>
    /// <remarks>Exchange codes are keys used to distinguish individual subscribers associated with the
    /// base symbol. The cache does not manage the actual delivery of candle data; it only tracks subscriptions and
    /// subscriber instances.</remarks>
    internal class DxFeedSubscriberCache : IDisposable
    {
        /// <summary>
        /// Gets the base symbol representing the underlying financial instrument.
        /// </summary>
        public CandleSymbol BaseSymbol { get; }

        /// <summary>
        /// Gets a value indicating whether any subscribers are currently registered.
        /// </summary>
        public bool HasSubscribers => cache.Count > 0;

        /// <summary>
        /// Gets a read-only mapping of exchange codes to their corresponding DxFeed subscribers.
        /// </summary>
        public IReadOnlyDictionary<char, DxFeedSubscriber> Subscribers => cache;

        /// <summary>
        /// Keyed by the exchange code of each added symbol, so at most one subscriber exists per
        /// exchange; the subscriber keeps the symbol from the first add for that code.
        /// </summary>
        private readonly ConcurrentDictionary<char, DxFeedSubscriber> cache; // Exchange code, subscriber
        /// <summary>
        /// Union of the types held by any subscriber in the cache. It is a plain HashSet, so only
        /// the dictionary is safe for concurrent access, not this set.
        /// </summary>
        private readonly HashSet<DxFeedSubscribeType> subscribeTypes;

        /// <summary>
        /// Initializes a new instance of the DxFeedSubscriberCache class for the specified candle symbol.
        /// </summary>
        /// <param name="symbol">The symbol representing the candle market data stream to associate with this subscriber cache.</param>
        public DxFeedSubscriberCache(CandleSymbol symbol)
        {
            // Kept for reference only; added symbols are grouped by their own exchange code, not
            // checked against this symbol.
            this.BaseSymbol = symbol;
            cache = new ConcurrentDictionary<char, DxFeedSubscriber>();
            subscribeTypes = [];
        }

        /// <summary>
        /// Adds a subscription to the specified candle symbol and subscription type. 
        /// If the exchange code already exists, the symbol is added to the existing subscriber. 
        /// Otherwise, a new subscriber is created.
        /// </summary>
        /// <param name="symbol">the symbol to add</param>
        /// <param name="type">the type of subscription to add</param>
        /// <returns>the subscriber that was created or updated</returns>
        internal DxFeedSubscriber AddSubscription(CandleSymbol symbol, DxFeedSubscribeType type)
        {
            // The lookup and the store are two separate steps, so two concurrent adds for a new
            // exchange code can each create a subscriber, and the later store replaces the earlier
            // one.
            if (!cache.TryGetValue(symbol.ExchangeCode, out var subscriber))
                cache[symbol.ExchangeCode] = subscriber = new DxFeedSubscriber(symbol);

            // Adding a type the subscriber already has still returns that subscriber, and the type
            // set is unchanged because the HashSet ignores duplicates.
            subscriber.AddSubscription(type);
            this.subscribeTypes.Add(type);

            return subscriber;
        }

        /// <summary>
        /// Removes a subscription of the specified type for the given candle symbol. 
        /// If no subscriber exists for the symbol's exchange code, or if the subscriber does not 
        /// contain the subscription type, the method returns null. If the subscriber no longer 
        /// has any subscriptions of the specified type, removes it from the subscribe type set. 
        /// If the subscriber has no remaining subscriptions, removes it from the cache.
        /// </summary>
        /// <param name="symbol">the symbol to remove</param>
        /// <param name="type">the type of subscription to remove</param>
        /// <returns>the subscriber that was updated, or null if no update was made</returns>
        internal DxFeedSubscriber RemoveSubscription(CandleSymbol symbol, DxFeedSubscribeType type)
        {
            // Returns null both when the exchange has no subscriber and when it lacks this type,
            // so a duplicate or unmatched remove changes nothing, not even the type set.
            if (!cache.TryGetValue(symbol.ExchangeCode, out var subscriber) || !subscriber.ContainsSubscription(type))
                return null;

            // This must run before the checks below, which read the subscriber's updated state to
            // decide whether the type and the exchange entry are still needed.
            subscriber.RemoveSubscription(type);

            // If all subscribers do not have this type of subscription, remove that type from the main cache
            if (cache.Values.All(s => !s.ContainsSubscription(type)))
                this.subscribeTypes.Remove(type);

            // If this subscriber has no remaining subscriptions, remove it from the cache
            if (!subscriber.HasSubscription)
                cache.TryRemove(symbol.ExchangeCode, out _);

            // The returned subscriber may already have been removed from the cache; callers can
            // check HasSubscription to tell whether the exchange was dropped.
            return subscriber;
        }

        /// <summary>
        /// Determines whether the specified subscription type is contained in the current collection.
        /// </summary>
        /// <param name="type">The subscription type to check for membership in the collection.</param>
        /// <returns>true if the specified subscription type is contained in the collection; otherwise, false.</returns>
        internal bool Contains(DxFeedSubscribeType type) => subscribeTypes.Contains(type);

        /// <summary>
        /// Tries to get the subscriber for the specified exchange code.
        /// </summary>
        /// <param name="exchangeCode">the exchange code to look up</param>
        /// <param name="subscriber">the subscriber found for the exchange code, if any</param>
        /// <returns>true if a subscriber for the specified exchange code is found, false otherwise.</returns>
        internal bool TryGetSubscriber(char exchangeCode, out DxFeedSubscriber subscriber) => cache.TryGetValue(exchangeCode, out subscriber);

        /// <summary>
        /// Releases all resources used by the current instance of the DxFeedSubscriberCache class.
        /// </summary>
        /// <remarks>Call this method when you are finished using the DxFeedSubscriberCache to ensure 
        /// that all held resources are properly released. This method clears cached data </remarks>
        public void Dispose()
        {
            // Only the references are dropped; the subscribers themselves are not disposed here.
            // HasSubscribers reads false afterwards.
            this.cache.Clear();
            this.subscribeTypes.Clear();
        }
    }
}
