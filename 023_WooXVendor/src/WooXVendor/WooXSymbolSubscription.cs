/*
 * Holds the state of one symbol's market-data subscription: subscription strings under keys, an
 * order book manager, and the last value received for each data kind. Subscriptions are kept in
 * two concurrent dictionaries, main and inner, so callers can ask about each set separately. Each
 * Update overload stores an incoming value only when its compared fields differ from the stored
 * one, and returns whether they did.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using WooXVendor.Models;

namespace WooXVendor;

internal partial class WooXSymbolSubscription : IDisposable
{
    /// <summary>
    /// Both maps go from a key to a subscription string and can be used from several threads.
    /// </summary>
    private readonly ConcurrentDictionary<string, string> innerSubscriptions;

    private readonly ConcurrentDictionary<string, string> mainSubscriptions;

    private readonly WooXSymbol symbol;

    private WooXOrderBookManager orderBookManager;

    private WooXQuote lastQuote;

    private WooXTicker lastTicker;

    private WooXPriceUpdate lastMark;

    private WooXOpenInterest lastOpenInterest;

    private WooXFundingRate lastFundingRate;

    public WooXSymbol Symbol => symbol;

    internal bool HasMainSubscription => mainSubscriptions.Count > 0;

    internal bool HasInnerSubscription => innerSubscriptions.Count > 0;

    public WooXOrderBookManager OrderBookManager
    {
        get
        {
            return orderBookManager;
        }
        private set
        {
            orderBookManager = value;
        }
    }

    internal WooXQuote LastQuote
    {
        get
        {
            return lastQuote;
        }
        private set
        {
            lastQuote = value;
        }
    }

    internal WooXTicker LastTicker
    {
        get
        {
            return lastTicker;
        }
        private set
        {
            lastTicker = value;
        }
    }

    internal WooXPriceUpdate LastMark
    {
        get
        {
            return lastMark;
        }
        private set
        {
            lastMark = value;
        }
    }

    public WooXOpenInterest LastOpenInterest
    {
        get
        {
            return lastOpenInterest;
        }
        private set
        {
            lastOpenInterest = value;
        }
    }

    public WooXFundingRate LastFundingRate
    {
        get
        {
            return lastFundingRate;
        }
        private set
        {
            lastFundingRate = value;
        }
    }

    public WooXSymbolSubscription(WooXSymbol symbol, ISymbolSubscriptionOwner api)
    {
        this.symbol = symbol;
        OrderBookManager = new WooXOrderBookManager(symbol, api);
        mainSubscriptions = new ConcurrentDictionary<string, string>();
        innerSubscriptions = new ConcurrentDictionary<string, string>();
    }

    /// <summary>
    /// TryAdd keeps the first value when the same key is added twice.
    /// </summary>
    internal void AddSubscription(string key, string subscription, bool isInner = false)
    {
        if (isInner)
        {
            innerSubscriptions.TryAdd(key, subscription);
        }
        else
        {
            mainSubscriptions.TryAdd(key, subscription);
        }
    }

    /// <summary>
    /// Removing a key that is not present does nothing.
    /// </summary>
    internal void RemoveSubscription(string key, bool isInner = false)
    {
        string removed;
        if (isInner)
        {
            innerSubscriptions.TryRemove(key, out removed);
        }
        else
        {
            mainSubscriptions.TryRemove(key, out removed);
        }
    }

    /// <summary>
    /// Main is checked first, so a key present in both sets yields the main value.
    /// </summary>
    internal bool TryGetSubscription(string key, out string subscription)
    {
        return mainSubscriptions.TryGetValue(key, out subscription) || innerSubscriptions.TryGetValue(key, out subscription);
    }

    /// <summary>
    /// Searches the values, not the keys, one by one.
    /// </summary>
    internal bool ContainsSubscription(string subscription, bool isInner = false)
    {
        if (isInner)
        {
            return innerSubscriptions.Values.Contains(subscription);
        }
        return mainSubscriptions.Values.Contains(subscription);
    }

    /// <summary>
    /// Returns true when no quote is stored yet or any of the four price and size fields differ.
    /// When only the timestamp moved, the stored object is kept and receives the new timestamp: a
    /// bid of 100 repeated later returns false while LastQuote.Timestamp advances.
    /// </summary>
    internal bool Update(WooXQuote quote)
    {
        bool changed = LastQuote == null || !(LastQuote.AskPrice == quote.AskPrice) || !(LastQuote.BidPrice == quote.BidPrice) || !(LastQuote.AskSize == quote.AskSize) || !(LastQuote.BidSize == quote.BidSize);
        if (changed)
        {
            LastQuote = quote;
        }
        LastQuote.Timestamp = quote.Timestamp;
        return changed;
    }

    /// <summary>
    /// Same scheme as the quote overload, comparing open, high, low, close, volume and amount.
    /// </summary>
    internal bool Update(WooXTicker ticker)
    {
        bool changed = LastTicker == null || !(LastTicker.Open == ticker.Open) || !(LastTicker.High == ticker.High) || !(LastTicker.Low == ticker.Low) || !(LastTicker.Close == ticker.Close) || !(LastTicker.Volume == ticker.Volume) || !(LastTicker.Amount == ticker.Amount);
        if (changed)
        {
            LastTicker = ticker;
        }
        LastTicker.Timestamp = ticker.Timestamp;
        return changed;
    }

    /// <summary>
    /// Compares only the price and otherwise follows the quote overload.
    /// </summary>
    internal bool Update(WooXPriceUpdate mark)
    {
        bool changed = LastMark == null || !(LastMark.Price == mark.Price);
        if (changed)
        {
            LastMark = mark;
        }
        LastMark.Timestamp = mark.Timestamp;
        return changed;
    }

    /// <summary>
    /// Compares only Price and, unlike the quote, ticker and mark overloads, does not copy the
    /// timestamp onto an unchanged stored value.
    /// </summary>
    internal bool Update(WooXOpenInterest openInterest)
    {
        bool changed = LastOpenInterest == null || !(LastOpenInterest.Price == openInterest.Price);
        if (changed)
        {
            LastOpenInterest = openInterest;
        }
        return changed;
    }

    internal bool Update(WooXFundingRate fundingRate)
    {
        bool changed = LastFundingRate == null || !(LastFundingRate.Price == fundingRate.Price);
        if (changed)
        {
            LastFundingRate = fundingRate;
        }
        return changed;
    }

    /// <summary>
    /// Clears both subscription sets and the stored quote and ticker; mark, open interest, funding
    /// rate and the order book manager are left as they are.
    /// </summary>
    public void Dispose()
    {
        mainSubscriptions.Clear();
        innerSubscriptions.Clear();
        LastTicker = null;
        LastQuote = null;
    }
}
