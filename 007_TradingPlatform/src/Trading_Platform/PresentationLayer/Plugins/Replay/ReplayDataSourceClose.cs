/*
 * Builds single-quote replay sources from one history item: one class centres the quote on a bar's
 * close, the other on a mark's price. Each reads only items[0] and returns no quotes when that
 * item is of another type. The bid goes bidOffset ticks below and the ask askOffset ticks above
 * that price, using the first tick size in Symbol.VariableTickList, and both sides are sized from
 * the item's full volume.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace Trading_Platform.PresentationLayer.Plugins.Replay;

/// <summary>
/// Emits one quote per bar around bar.Close, stamped at bar.TimeLeft like the open-based sources.
/// </summary>
internal sealed class ReplayDataSourceClose : ReplayDataSource
{
    private readonly int askOffset;
    private readonly int bidOffset;

    public ReplayDataSourceClose(MessageSymbol symbol, bool ignoreMinQuoteTime, double speed, int askOffset, int bidOffset) : base(symbol, ignoreMinQuoteTime, speed)
    {
        this.askOffset = askOffset;
        this.bidOffset = bidOffset;
    }

    public override IEnumerable<QuotesHolder> GetQuotes(IHistoryItem[] items)
    {
        // An empty items array throws IndexOutOfRangeException; any extra items are ignored.
        if (items[0] is not HistoryItemBar bar)
            return Array.Empty<QuotesHolder>();

        var size = ConvertSize(bar.Volume);

        return new QuotesHolder[]
        {
            new()
            {
                Dom = new DomWrapper
                {
                    SymbolId = Symbol.Id,
                    QuoteTime = bar.TimeLeft,
                    Bids = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            // With Close 50, tick size 0.01 and bidOffset 3, the bid is 50 - 3 *
                            // 0.01 = 49.97.
                            Id = IdGenerator.GetNext(),
                            Price = bar.Close - bidOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    },
                    Asks = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            Id = IdGenerator.GetNext(),
                            Price = bar.Close + askOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    }
                }
            }
        };
    }
}

/// <summary>
/// Built the same way as the close-based source, but it accepts only HistoryItemMark items and
/// centres on mark.Price, so bars passed here produce no quotes.
/// </summary>
internal sealed class ReplayDataSourceMark : ReplayDataSource
{
    private readonly int askOffset;
    private readonly int bidOffset;

    public ReplayDataSourceMark(MessageSymbol symbol, bool ignoreMinQuoteTime, double speed, int askOffset, int bidOffset) : base(symbol, ignoreMinQuoteTime, speed)
    {
        this.askOffset = askOffset;
        this.bidOffset = bidOffset;
    }

    public override IEnumerable<QuotesHolder> GetQuotes(IHistoryItem[] items)
    {
        if (items[0] is not HistoryItemMark mark)
            return Array.Empty<QuotesHolder>();

        // The size comes from the mark's own Volume and is shared by both levels.
        var size = ConvertSize(mark.Volume);

        return new QuotesHolder[]
        {
            new()
            {
                Dom = new DomWrapper
                {
                    SymbolId = Symbol.Id,
                    QuoteTime = mark.TimeLeft,
                    Bids = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            Id = IdGenerator.GetNext(),
                            Price = mark.Price - bidOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    },
                    Asks = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            Id = IdGenerator.GetNext(),
                            Price = mark.Price + askOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    }
                }
            }
        };
    }
}
