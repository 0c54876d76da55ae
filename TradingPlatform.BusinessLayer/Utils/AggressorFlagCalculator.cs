using System.Collections.Concurrent;

namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>
/// Works out the side that started a trade where the feed does not say: a trade at or above the symbol's last ask was
/// a buy, at or below the last bid a sell; between them it is not known.
/// </summary>
public sealed partial class AggressorFlagCalculator : IDisposable
{
    private readonly ConcurrentDictionary<string, (double Bid, double Ask)> lastBidAsk = new();

    /// <summary>Keeps the latest bid and ask of the quote's symbol.</summary>
    public void CollectBidAsk(Quote quote)
    {
        if (quote?.SymbolId != null)
            this.lastBidAsk[quote.SymbolId] = (quote.Bid, quote.Ask);
    }

    public AggressorFlag CalculateAggressorFlag(Last last)
    {
        if (last?.SymbolId == null || !this.lastBidAsk.TryGetValue(last.SymbolId, out var bidAsk))
            return AggressorFlag.NotSet;
        if (!double.IsNaN(bidAsk.Ask) && last.Price >= bidAsk.Ask)
            return AggressorFlag.Buy;
        if (!double.IsNaN(bidAsk.Bid) && last.Price <= bidAsk.Bid)
            return AggressorFlag.Sell;
        return AggressorFlag.None;
    }

    public void Dispose() => this.lastBidAsk.Clear();
}
