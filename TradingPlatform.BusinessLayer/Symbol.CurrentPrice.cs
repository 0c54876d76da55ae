namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>
    /// The symbol's latest price of a history type (007's SymbolPriceRelation fills a price setting with it): the bid,
    /// the ask, the mark, the middle of bid and ask, else the last trade; NaN while none has come.
    /// </summary>
    public double GetCurrentPrice(HistoryType historyType) => historyType switch
    {
        HistoryType.Bid => this.Bid,
        HistoryType.Ask => this.Ask,
        HistoryType.Mark => this.Mark,
        HistoryType.BidAsk or HistoryType.Midpoint => (this.Bid + this.Ask) / 2,
        _ => this.Last
    };
}
