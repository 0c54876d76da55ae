/*
 * Turns tick history into one replay quote per item. One class uses the recorded bid and ask
 * prices with their own sizes, and the other builds both sides from a last-trade price shifted by
 * tick offsets. Both read only items[0] and return nothing if it has the wrong type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace Trading_Platform.PresentationLayer.Plugins.Replay;

/// <summary>
/// No offsets are applied, so the quote mirrors the recorded bid and ask prices exactly.
/// </summary>
internal sealed class ReplayDataSourceTick : ReplayDataSource
{
    public ReplayDataSourceTick(MessageSymbol symbol, bool ignoreMinQuoteTime, double speed) : base(symbol, ignoreMinQuoteTime, speed)
    {
    }

    public override IEnumerable<QuotesHolder> GetQuotes(IHistoryItem[] items)
    {
        // An empty array throws IndexOutOfRangeException; a first item of another type yields no
        // quotes.
        if (items[0] is not HistoryItemTick tick)
            return Array.Empty<QuotesHolder>();

        return new QuotesHolder[]
        {
            new()
            {
                Dom = new DomWrapper
                {
                    SymbolId = Symbol.Id,
                    QuoteTime = tick.TimeLeft,
                    Bids = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            // Bid and ask sizes are converted separately, so the two levels can
                            // differ in size.
                            Id = IdGenerator.GetNext(),
                            Price = tick.Bid,
                            Size = ConvertSize(tick.BidSize),
                        }
                    },
                    Asks = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            Id = IdGenerator.GetNext(),
                            Price = tick.Ask,
                            Size = ConvertSize(tick.AskSize),
                        }
                    }
                }
            }
        };
    }
}

/// <summary>
/// Only HistoryItemLast items produce a quote; a HistoryItemTick passed here gives an empty result.
/// </summary>
internal sealed class ReplayDataSourceTickLast : ReplayDataSource
{
    private readonly int askOffset;
    private readonly int bidOffset;

    public ReplayDataSourceTickLast(MessageSymbol symbol, bool ignoreMinQuoteTime, double speed, int askOffset, int bidOffset) : base(symbol, ignoreMinQuoteTime, speed)
    {
        this.askOffset = askOffset;
        this.bidOffset = bidOffset;
    }

    public override IEnumerable<QuotesHolder> GetQuotes(IHistoryItem[] items)
    {
        if (items[0] is not HistoryItemLast tick)
            return Array.Empty<QuotesHolder>();

        // The trade volume is used as the size on both sides.
        var size = ConvertSize(tick.Volume);
        return new QuotesHolder[]
        {
            new()
            {
                Dom = new DomWrapper
                {
                    SymbolId = Symbol.Id,
                    QuoteTime = tick.TimeLeft,
                    Bids = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            // With Price 10, tick size 0.05, bidOffset 1 and askOffset 1, the
                            // quote is 9.95 bid and 10.05 ask.
                            Id = IdGenerator.GetNext(),
                            Price = tick.Price - bidOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    },
                    Asks = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            Id = IdGenerator.GetNext(),
                            Price = tick.Price + askOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    }
                }
            }
        };
    }
}
