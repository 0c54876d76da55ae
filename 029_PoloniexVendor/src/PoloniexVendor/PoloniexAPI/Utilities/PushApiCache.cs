/*
 * Tracks, for each Poloniex symbol, which subscription channels it holds as combined flags, and
 * keeps a separate ticker list for each of the four channels. AppendReference and StripReference
 * update both structures under a lock on the instance. Each one returns true only when the symbol
 * as a whole appears or disappears.
 */
using PoloniexVendor.PoloniexAPI.Models;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using PoloniexVendor.PoloniexAPI.Utilities;

namespace PoloniexVendor.PoloniexAPI.Utilities
{
    /// <summary>
    /// This class stores the data of subscribed PushApiChannel.
    /// </summary>
    internal class PushApiCache
    {
        /// <summary>
        /// Maps each symbol to the bitwise OR of its subscribed channels.
        /// </summary>
        private Dictionary<string, PoloniexSubscriptionChannel> _subscribedSymbolsRefence;

        private Dictionary<PoloniexSubscriptionChannel, List<PoloniexTicker>> _cacheTickerByType;
        public Dictionary<PoloniexSubscriptionChannel, List<PoloniexTicker>> CacheTickerByType
        {
            get { return _cacheTickerByType; }
        }

        public PushApiCache()
        {
            // Every channel passed to the methods below must be one of the four single values
            // seeded here; any other value makes the list indexer throw KeyNotFoundException.
            _subscribedSymbolsRefence = new Dictionary<string, PoloniexSubscriptionChannel>();

            // One ticker list per channel.
            _cacheTickerByType = new Dictionary<PoloniexSubscriptionChannel, List<PoloniexTicker>>()
            {
                { PoloniexSubscriptionChannel.Level1, new List<PoloniexTicker>() },
                { PoloniexSubscriptionChannel.Level2, new List<PoloniexTicker>() },
                { PoloniexSubscriptionChannel.Trades, new List<PoloniexTicker>() },
                { PoloniexSubscriptionChannel.Ticker, new List<PoloniexTicker>() }
            };
        }

        /// <summary>
        /// Appends the symbol reference inside the cache, in case its not included.
        /// </summary>
        /// <param name="ticker"></param>
        /// <param name="channel"></param>
        /// <returns></returns>
        public bool AppendReference(PoloniexTicker ticker, PoloniexSubscriptionChannel channel)
        {
            lock (this)
            {
                if (_subscribedSymbolsRefence.ContainsKey(ticker.PoloniexSymbol))
                {
                    // A channel the symbol already holds changes nothing, which keeps the ticker
                    // from being listed twice.
                    if (_subscribedSymbolsRefence[ticker.PoloniexSymbol].HasFlag(channel))
                        return false;

                    // A new channel for a known symbol adds its bit and lists the ticker, but
                    // returns false because the symbol was already tracked.
                    _subscribedSymbolsRefence[ticker.PoloniexSymbol] |= channel;
                    _cacheTickerByType[channel].Add(ticker);

                    return false;
                }

                // Only the first channel of a new symbol returns true, e.g. Level1 first gives
                // true and Trades later gives false.
                _subscribedSymbolsRefence.Add(ticker.PoloniexSymbol, channel);
                _cacheTickerByType[channel].Add(ticker);
                return true;
            }
        }

        /// <summary>
        /// Removes the symbol from cache and returns whether the operation is successfull.
        /// </summary>
        /// <param name="ticker"></param>
        /// <param name="channel"></param>
        public bool StripReference(PoloniexTicker ticker, PoloniexSubscriptionChannel channel)
        {
            lock (this)
            {
                if (_subscribedSymbolsRefence.ContainsKey(ticker.PoloniexSymbol))
                {
                    // Removing the symbol's only channel drops the symbol entirely and returns
                    // true.
                    if (_subscribedSymbolsRefence[ticker.PoloniexSymbol] == channel)
                    {
                        _subscribedSymbolsRefence.Remove(ticker.PoloniexSymbol);
                        _cacheTickerByType[channel].Remove(ticker);

                        return true;
                    }
                    
                    // For a symbol holding several channels, XOR removes this channel's bit and
                    // the symbol stays, e.g. Level1|Trades minus Trades leaves Level1.
                    _subscribedSymbolsRefence[ticker.PoloniexSymbol] ^= channel;
                }

                // Also runs for unknown symbols; the result is false whenever the symbol remains
                // or was never tracked.
                _cacheTickerByType[channel].Remove(ticker);
                return false;
            }
        }

        public void Clear()
        {
            _subscribedSymbolsRefence.Clear();

            foreach (var subscriptions in _cacheTickerByType)
                subscriptions.Value.Clear();
        }
    }
}
