/*
 * Holds per-symbol market state: main and secondary subscription sets, the last quote, and the bid
 * and ask book levels keyed by level number. UpdateQuote stores each incoming quote, and FillQuote
 * completes a partial bid/ask quote from the stored one. ApplyDepth either loads a snapshot or
 * merges incremental level changes into the two sorted books. It raises DepthSnapshot or
 * DepthLevelChanged with the symbol.
 */
using System;
using System.Collections.Generic;
using BellaVio.API;
using TradingPlatform.BusinessLayer;

namespace BellaVio.Integration;

internal class ValratecTradingData : IDisposable {
    private readonly HashSet<ValratecSubscriptionType> mainSubscriptions;
    private readonly HashSet<ValratecSubscriptionType> secondarySubscriptions;
    private readonly SortedDictionary<short, ValratecDepthLevel> askLevels;
    private readonly SortedDictionary<short, ValratecDepthLevel> bidLevels;

    /// <summary>
    /// Only main subscriptions count here; a symbol with only secondary subscriptions reports
    /// false.
    /// </summary>
    public bool HasMainSubscription => mainSubscriptions.Count > 0;

    internal event ValratecDepthSnapshotHandler DepthSnapshot;

    internal event ValratecDepthLevelHandler DepthLevelChanged;

    public ValratecQuote LastQuote { get; internal set; }

    private readonly string symbol;

    public string Symbol => symbol;

    public ValratecTradingData(string dataSymbol) {
        symbol = dataSymbol;
        askLevels = new SortedDictionary<short, ValratecDepthLevel>();
        bidLevels = new SortedDictionary<short, ValratecDepthLevel>();
        mainSubscriptions = new HashSet<ValratecSubscriptionType>();
        secondarySubscriptions = new HashSet<ValratecSubscriptionType>();
    }

    /// <summary>
    /// Returns the HashSet result, which is false when the type is already in the chosen set.
    /// </summary>
    internal bool AddSubscription(ValratecSubscriptionType type, bool secondary) {
        if (secondary) {
            return secondarySubscriptions.Add(type);
        }
        return mainSubscriptions.Add(type);
    }

    /// <summary>
    /// Returns false when the type was not in the chosen set.
    /// </summary>
    internal bool RemoveSubscription(ValratecSubscriptionType type, bool secondary) {
        if (secondary) {
            return secondarySubscriptions.Remove(type);
        }
        return mainSubscriptions.Remove(type);
    }

    internal bool HasSubscription(ValratecSubscriptionType type) { return mainSubscriptions.Contains(type) || secondarySubscriptions.Contains(type); }

    internal bool UpdateQuote(ValratecQuote quote)
    {
        // The first quote is always reported as a change; later quotes replace LastQuote but
        // report true only when they carry ticker fields.
        if (LastQuote == null)
        {
            LastQuote = quote;
            return true;
        }
        LastQuote = quote;
        return quote.HasTickerFields;
    }

    /// <summary>
    /// Fills the bid, ask and their sizes that the new quote lacks from LastQuote without changing
    /// LastQuote. Example: a quote with only Bid 10, after a stored quote with Ask 11, leaves with
    /// Bid 10 and Ask 11. It returns false, filling nothing, before any quote is stored or when the
    /// new quote has no bid/ask data.
    /// </summary>
    internal bool FillQuote(ValratecQuote quote) {
        if (LastQuote == null || !quote.HasBidAsk) {
            return false;
        }

        if (!quote.Ask.HasValue && LastQuote.Ask.HasValue) {
            quote.Ask = LastQuote.Ask;
        }

        if (!quote.AskSize.HasValue && LastQuote.AskSize.HasValue) {
            quote.AskSize = LastQuote.AskSize;
        }

        if (!quote.Bid.HasValue && LastQuote.Bid.HasValue) {
            quote.Bid = LastQuote.Bid;
        }

        if (!quote.BidSize.HasValue && LastQuote.BidSize.HasValue) {
            quote.BidSize = LastQuote.BidSize;
        }

        // A quote without a time is stamped with the platform's current UTC time.
        if (quote.Time == default) {
            quote.RawTime = Core.Instance.TimeUtils.DateTimeUtcNow;
        }

        return true;
    }

    internal void ApplyDepth(ValratecDepthChange change)
    {
        if (change == null) {
            return;
        }

        if (change.Reset) {
            foreach (var level in change.Levels)
            {
                // Levels without a level number are not stored, yet the snapshot event still
                // receives the full Levels list including them.
                if (level.Level != null)
                {
                    if (level.Side.GetValueOrDefault() == ValratecDepthLevelSide.Buy)
                    {
                        bidLevels[level.Level.Value] = level;
                    }
                    else
                    {
                        askLevels[level.Level.Value] = level;
                    }
                }
            }

            DepthSnapshot?.Invoke(Symbol, change.Levels);

            return;
        }

        // In the incremental path, only levels with a number are stored and reported, one
        // DepthLevelChanged call per level.
        foreach (var level in change.Levels)
        {
            if (level.Level.HasValue)
            {
                var levels = level.Side.GetValueOrDefault() == ValratecDepthLevelSide.Buy ? bidLevels : askLevels;
                // Incremental updates carry only changed fields, so an unchanged price or size is
                // copied from the stored level. Price and size are checked independently.
                if (!level.IsPriceChanged && levels.TryGetValue(level.Level.Value, out var previous)) {
                    level.Price = previous.Price;
                }
                if (!level.IsSizeChanged && levels.TryGetValue(level.Level.Value, out previous)) {
                    level.Size = previous.Size;
                }

                // A closed level is removed from its book but is still reported through
                // DepthLevelChanged.
                if (level.IsClosed) {
                    levels.Remove(level.Level.Value);
                }
                else {
                    levels[level.Level.Value] = level;
                }

                DepthLevelChanged?.Invoke(Symbol, level);
            }
        }
    }

    /// <summary>
    /// Clears state but leaves event handlers attached.
    /// </summary>
    public void Dispose() {
        LastQuote = null;
        askLevels?.Clear();
        bidLevels?.Clear();
        mainSubscriptions?.Clear();
        secondarySubscriptions?.Clear();
    }
}
