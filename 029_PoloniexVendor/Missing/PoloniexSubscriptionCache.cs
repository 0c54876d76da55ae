using System.Collections.Generic;
using System.Linq;
using PoloniexVendor.PoloniexAPI.Models;

namespace PoloniexVendor.PoloniexAPI
{
    /// <summary>
    /// The pairs subscribed per subscription type.
    /// </summary>
    internal sealed class PoloniexSubscriptionCache
    {
        private readonly object sync = new();

        public Dictionary<PoloniexSubscribeType, List<PoloniexTicker>> CacheTickerByType { get; } = new()
        {
            [PoloniexSubscribeType.Quote] = new(),
            [PoloniexSubscribeType.Ticker] = new(),
            [PoloniexSubscribeType.Level2] = new(),
            [PoloniexSubscribeType.Trades] = new(),
        };

        /// <summary>
        /// Adds the pair to the type; true when the pair had no subscription of any type before.
        /// </summary>
        public bool AddSubscription(PoloniexTicker ticker, PoloniexSubscribeType type)
        {
            lock (sync)
            {
                var wasSubscribed = IsSubscribed(ticker.PoloniexSymbol);
                var list = CacheTickerByType[type];
                if (!list.Any(t => t.PoloniexSymbol == ticker.PoloniexSymbol))
                    list.Add(ticker);
                return !wasSubscribed;
            }
        }

        /// <summary>
        /// Removes the pair from the type; true when no type of the pair is left.
        /// </summary>
        public bool RemoveSubscription(PoloniexTicker ticker, PoloniexSubscribeType type)
        {
            lock (sync)
            {
                CacheTickerByType[type].RemoveAll(t => t.PoloniexSymbol == ticker.PoloniexSymbol);
                return !IsSubscribed(ticker.PoloniexSymbol);
            }
        }

        public void Clear()
        {
            lock (sync)
            {
                foreach (var list in CacheTickerByType.Values)
                    list.Clear();
            }
        }

        public bool IsSubscribed(string poloniexSymbol)
        {
            lock (sync)
                return CacheTickerByType.Values.Any(list => list.Any(t => t.PoloniexSymbol == poloniexSymbol));
        }
    }
}
