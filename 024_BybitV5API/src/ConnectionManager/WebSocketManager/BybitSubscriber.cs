/*
 * Holds the subscription bookkeeping and the latest market state for one symbol. Three maps link
 * subscription types, stream names and stream metadata, so the market manager can ask whether a
 * stream or type is still in use before touching the connection. The update methods merge incoming
 * order book or ticker data into the cached quote and ticker and report whether anything worth
 * publishing changed. The mark, index and underlying price updates rely on a ticker that
 * TryUpdateTicker has already stored.
 */
using BybitV5API.API;
using BybitV5API.API.Models;
using StreamConnectionManager.Models;
using System.Collections.Concurrent;

namespace BybitV5API.ConnectionManager.WebSocketManager;

internal class BybitSubscriber : IDisposable
{
    /// <summary>
    /// Each type points to one stream name; several types can point to the same name.
    /// </summary>
    private readonly ConcurrentDictionary<BybitSubscriptionType, string> streamsBySubscriptionType;
    /// <summary>
    /// Reverse map: a stream stays here only while its type set is not empty, which is what
    /// ContainsStream reports.
    /// </summary>
    private readonly ConcurrentDictionary<string, HashSet<BybitSubscriptionType>> subscriptionTypesByStream;
    private readonly ConcurrentDictionary<string, StreamMetadata> metadataByStream;

    public BybitSymbol Symbol { get; }

    public BybitRealtimeMarketQuote? LastQuote { get; private set; }
    public BybitRealtimeTicker? Ticker { get; private set; }

    /// <summary>
    /// Checked by types rather than streams.
    /// </summary>
    public bool HasSubscriptions => !streamsBySubscriptionType.IsEmpty;
    /// <summary>
    /// Counts streams, not types: Daybar and MarkPrice on one tickers stream count as 1.
    /// </summary>
    public int SubscriptionsCount => subscriptionTypesByStream.Count;

    /// <summary>
    /// Becomes true on the first ticker update that counts and never goes back to false.
    /// </summary>
    public bool IsTickerPopulated { get; private set; }

    public BybitSubscriber(BybitSymbol symbol)
    {
        Symbol = symbol;
        streamsBySubscriptionType = [];
        subscriptionTypesByStream = [];
        metadataByStream = [];
    }

    internal void AddSubscription(BybitSubscriptionType type, StreamMetadata meta)
    {
        // Assignment overwrites and the HashSet ignores duplicates, so adding the same type twice
        // keeps one entry.
        streamsBySubscriptionType[type] = meta.Name;

        if (!subscriptionTypesByStream.TryGetValue(meta.Name, out var types))
        {
            subscriptionTypesByStream[meta.Name] = types = [];
        }

        types.Add(type);
        metadataByStream[meta.Name] = meta;
    }

    internal void RemoveSubscription(BybitSubscriptionType type, StreamMetadata meta)
    {
        // The type mapping is removed even when the stream is unknown.
        _ = streamsBySubscriptionType.TryRemove(type, out _);

        if (!subscriptionTypesByStream.TryGetValue(meta.Name, out var types))
        {
            return;
        }

        if (streamsBySubscriptionType.ContainsKey(type))
        {
            return;
        }

        _ = types.Remove(type);

        // When the last type leaves a stream, its name and metadata go, so ContainsStream turns
        // false and the manager unsubscribes the stream.
        if (types.Count == 0)
        {
            _ = subscriptionTypesByStream.TryRemove(meta.Name, out _);
            _ = metadataByStream.TryRemove(meta.Name, out _);
        }
    }

    internal bool ContainsStream(string stream) => subscriptionTypesByStream.TryGetValue(stream, out var subscriptions) && subscriptions.Count > 0;

    internal bool TryGetTopicType(string stream, out StreamMetadata meta) => metadataByStream.TryGetValue(stream, out meta);

    internal bool ContainsSubscription(BybitSubscriptionType type) => streamsBySubscriptionType.ContainsKey(type);

    /// <summary>
    /// Walks bid and ask levels side by side. Every level with a non-zero size overwrites the
    /// quote, so the last such level wins, and zero-size levels leave the earlier values in place.
    /// For example, bids [[100,2],[99,0]] give a bid of 100 at size 2.
    /// </summary>
    internal bool TryUpdateQuote(BybitMarketOrderBook book, out BybitRealtimeMarketQuote quote)
    {
        // Starts from the cached quote or an empty one, so a side missing from this book keeps its
        // earlier values.
        quote = LastQuote ?? new BybitRealtimeMarketQuote();

        var length = Math.Max(book.Bids.Length, book.Asks.Length);

        for (var i = 0; i < length; i++)
        {
            if (book.Bids.Length > i)
            {
                var bid = book.Bids[i];
                var bidSize = bid[1];
                var bidPrice = bid[0];

                if (bidSize != 0)
                {
                    quote.BidSize = bidSize;
                    quote.BidPrice = bidPrice;
                }
            }

            if (book.Asks.Length > i)
            {
                var ask = book.Asks[i];

                var askSize = ask[1];
                var askPrice = ask[0];

                if (askSize != 0)
                {
                    quote.AskSize = askSize;
                    quote.AskPrice = askPrice;
                }
            }
        }

        // Time and LastQuote are stored even when the result is reported as not valid.
        quote.Time = book.Time;

        LastQuote = quote;

        return quote.IsValid;
    }

    /// <summary>
    /// Copies only the ticker sides that are present and differ; for example, a ticker with just a
    /// bid price of 10 against a stored 9 changes the bid and leaves the ask.
    /// </summary>
    internal bool TryUpdateQuote(BybitRealtimeTicker ticker, out BybitRealtimeMarketQuote quote)
    {
        var hasUpdates = false;
        quote = LastQuote ?? new BybitRealtimeMarketQuote();

        if (ticker.AskPrice is not null && ticker.AskPrice != quote.AskPrice)
        {
            quote.AskPrice = (double)ticker.AskPrice;

            hasUpdates = true;
        }

        if (ticker.AskSize is not null && ticker.AskSize != quote.AskSize)
        {
            quote.AskSize = (double)ticker.AskSize;

            hasUpdates = true;
        }

        if (ticker.BidPrice is not null && ticker.BidPrice != quote.BidPrice)
        {
            quote.BidPrice = (double)ticker.BidPrice;

            hasUpdates = true;
        }

        if (ticker.BidSize is not null && ticker.BidSize != quote.BidSize)
        {
            quote.BidSize = (double)ticker.BidSize;

            hasUpdates = true;
        }

        if (hasUpdates)
        {
            LastQuote = quote;
        }

        // Returns false when nothing changed, even if the quote is valid, so an unchanged ticker
        // publishes nothing.
        return hasUpdates && quote.IsValid;
    }

    internal bool TryUpdateTicker(BybitRealtimeTicker ticker)
    {
        var hasUpdates = false;

        // The first ticker is stored as that instance and always counts as an update; later
        // tickers are merged into it.
        if (this.Ticker is null)
        {
            this.Ticker = ticker;
            hasUpdates = true;
        }
        else
        {
            // Last price and top-of-book changes are merged without setting hasUpdates, so on
            // their own they never make this return true.
            if (ticker.LastPrice is not null && ticker.LastPrice != this.Ticker.LastPrice)
            {
                this.Ticker.LastPrice = (double)ticker.LastPrice;
            }

            if (ticker.AskPrice is not null && ticker.AskPrice != this.Ticker.AskPrice)
            {
                this.Ticker.AskPrice = (double)ticker.AskPrice;
            }

            if (ticker.AskSize is not null && ticker.AskSize != this.Ticker.AskSize)
            {
                this.Ticker.AskSize = (double)ticker.AskSize;
            }

            if (ticker.BidPrice is not null && ticker.BidPrice != this.Ticker.BidPrice)
            {
                this.Ticker.BidPrice = (double)ticker.BidPrice;
            }

            if (ticker.BidSize is not null && ticker.BidSize != this.Ticker.BidSize)
            {
                this.Ticker.BidSize = (double)ticker.BidSize;
            }

            // Day statistics, open interest, funding and greeks are the fields that mark an
            // update.
            if (ticker.Change24h is not null && ticker.Change24h != this.Ticker.Change24h)
            {
                this.Ticker.Change24h = (double)ticker.Change24h;
                hasUpdates = true;
            }

            if (ticker.Price24hPercent is not null && ticker.Price24hPercent != this.Ticker.Price24hPercent)
            {
                this.Ticker.Price24hPercent = (double)ticker.Price24hPercent;
                hasUpdates = true;
            }

            if (ticker.PrevPrice24h is not null && ticker.PrevPrice24h != this.Ticker.PrevPrice24h)
            {
                this.Ticker.PrevPrice24h = (double)ticker.PrevPrice24h;
                hasUpdates = true;
            }

            if (ticker.HighPrice24h is not null && ticker.HighPrice24h != this.Ticker.HighPrice24h)
            {
                this.Ticker.HighPrice24h = (double)ticker.HighPrice24h;
                hasUpdates = true;
            }

            if (ticker.LowPrice24h is not null && ticker.LowPrice24h != this.Ticker.LowPrice24h)
            {
                this.Ticker.LowPrice24h = (double)ticker.LowPrice24h;
                hasUpdates = true;
            }

            if (ticker.OpenInterest is not null && ticker.OpenInterest != this.Ticker.OpenInterest)
            {
                this.Ticker.OpenInterest = (double)ticker.OpenInterest;
                hasUpdates = true;
            }

            if (ticker.Turnover24h is not null && ticker.Turnover24h != this.Ticker.Turnover24h)
            {
                this.Ticker.Turnover24h = (double)ticker.Turnover24h;
                hasUpdates = true;
            }

            if (ticker.Volume24h is not null && ticker.Volume24h != this.Ticker.Volume24h)
            {
                this.Ticker.Volume24h = (double)ticker.Volume24h;
                hasUpdates = true;
            }

            if (ticker.FundingRate is not null && ticker.FundingRate != this.Ticker.FundingRate)
            {
                this.Ticker.FundingRate = (double)ticker.FundingRate;
                hasUpdates = true;
            }

            if (ticker.NextFundingTimeMs is not null && ticker.NextFundingTimeMs != this.Ticker.NextFundingTimeMs)
            {
                this.Ticker.NextFundingTimeMs = (long)ticker.NextFundingTimeMs;
                hasUpdates = true;
            }

            if (ticker.Delta is not null && ticker.Delta != this.Ticker.Delta)
            {
                this.Ticker.Delta = (double)ticker.Delta;
                hasUpdates = true;
            }

            if (ticker.Gamma is not null && ticker.Gamma != this.Ticker.Gamma)
            {
                this.Ticker.Gamma = (double)ticker.Gamma;
                hasUpdates = true;
            }

            if (ticker.Theta is not null && ticker.Theta != this.Ticker.Theta)
            {
                this.Ticker.Theta = (double)ticker.Theta;
                hasUpdates = true;
            }

            if (ticker.Vega is not null && ticker.Vega != this.Ticker.Vega)
            {
                this.Ticker.Vega = (double)ticker.Vega;
                hasUpdates = true;
            }

            // Time only moves forward; an older ticker time is ignored.
            if (ticker.Time.Ticks > this.Ticker.Time.Ticks)
            {
                this.Ticker.Time = ticker.Time;
            }
        }

        if(hasUpdates && !IsTickerPopulated)
        {
            IsTickerPopulated = true;
        }

        return hasUpdates;
    }

    /// <summary>
    /// Needs Ticker already set by TryUpdateTicker; the incoming ticker is given as the out value
    /// only when its mark price is present and differs from the stored one.
    /// </summary>
    internal bool TryUpdateMarkPrice(BybitRealtimeTicker ticker, out IBybitMarkPrice? markPriceTicker)
    {
        markPriceTicker = null;

        if (Ticker is null)
        {
            return false;
        }

        if(ticker.MarkPrice is not null && ticker.MarkPrice != Ticker.MarkPrice)
        {
            Ticker.MarkPrice = (double)ticker.MarkPrice;
            markPriceTicker = ticker;
        }

        return markPriceTicker is not null;
    }

    /// <summary>
    /// Same pattern as TryUpdateMarkPrice, applied to the index price.
    /// </summary>
    internal bool TryUpdateIndexPrice(BybitRealtimeTicker ticker, out IBybitIndexPrice? indexPriceTicker)
    {
        indexPriceTicker = null;

        if (Ticker is null)
        {
            return false;
        }

        if (ticker.IndexPrice is not null && ticker.IndexPrice != Ticker.IndexPrice)
        {
            Ticker.IndexPrice = (double)ticker.IndexPrice;
            indexPriceTicker = ticker;
        }

        return indexPriceTicker is not null;
    }

    /// <summary>
    /// Same pattern, applied to the underlying price, which is copied without a cast.
    /// </summary>
    internal bool TryUpdateUnderlyingPrice(BybitRealtimeTicker ticker, out IBybitOptionUnderlierPrice? underlyingPriceTicker)
    {
        underlyingPriceTicker = null;

        if (Ticker is null)
        {
            return false;
        }

        if (ticker.UnderlyingPrice is not null && ticker.UnderlyingPrice != Ticker.UnderlyingPrice)
        {
            Ticker.UnderlyingPrice = ticker.UnderlyingPrice;
            underlyingPriceTicker = ticker;
        }

        return underlyingPriceTicker is not null;
    }

    /// <summary>
    /// Called by the market manager once a subscriber has no types left.
    /// </summary>
    public void Dispose()
    {
        streamsBySubscriptionType.Clear();
        foreach (var value in subscriptionTypesByStream.Values)
        {
            value.Clear();
        }
        subscriptionTypesByStream.Clear();
        metadataByStream.Clear();
    }
}
