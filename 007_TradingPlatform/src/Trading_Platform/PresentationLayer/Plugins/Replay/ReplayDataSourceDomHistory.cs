/*
 * Replays a recorded order-book snapshot as one quote whose bid and ask levels are copied level by
 * level from a HistoryItemDom, keeping their order, prices and sizes. Any other type of first item
 * yields no quotes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace Trading_Platform.PresentationLayer.Plugins.Replay;

internal sealed class ReplayDataSourceDomHistory : ReplayDataSource
{
    public ReplayDataSourceDomHistory(MessageSymbol symbol, bool ignoreMinQuoteTime, double speed) : base(symbol, ignoreMinQuoteTime, speed)
    {
    }

    public override IEnumerable<QuotesHolder> GetQuotes(IHistoryItem[] items)
    {
        if (items[0] is not HistoryItemDom histDom)
            return Array.Empty<QuotesHolder>();

        return new QuotesHolder[]
        {
            new()
            {
                Dom = new DomWrapper
                {
                    SymbolId = Symbol.Id,
                    QuoteTime = histDom.TimeLeft,
                    Bids = histDom.Bids.Select(ConvertItem).ToList(),
                    Asks = histDom.Asks.Select(ConvertItem).ToList(),
                }
            }
        };

        // History level ids are kept, converted to strings, instead of new ones being drawn from
        // IdGenerator, and sizes are copied without ConvertSize.
        static PriceLevelItem ConvertItem(HistoryItemLevel2 x) => new()
        {
            Id = x.Id.ToString(),
            Price = x.Price,
            Size = x.Size
        };
    }
}
