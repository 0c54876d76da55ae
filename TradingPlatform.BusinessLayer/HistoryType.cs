namespace TradingPlatform.BusinessLayer;

/// <summary>Which price stream a history is built from.</summary>
public enum HistoryType
{
    Last,
    Bid,
    Ask,
    BidAsk,
    Mark,
    Midpoint,
    DOM_Quote = BidAsk,
    MarkPrice = Mark,
    MidPoint = Midpoint,
    /// <summary>Tick items as the source stores them (bid/ask ticks), not a price stream of bars.</summary>
    Tick = 6,
    /// <summary>The index (underlying) price stream of a derivative, served as quotes.</summary>
    IndexPrice = 7,
    /// <summary>Bars the source builds itself (e.g. crypto bars), not built from trades here.</summary>
    Bar = 100,
    /// <summary>Bars and ticks of trades both (a symbol whose history is both).</summary>
    Both = 101,
    DOM_Quotes = BidAsk, // the CSV import's name for quotes history
    // names 035's QUAREVIA vendor uses
    Quote = BidAsk,
    // 007's simulation controls' names
    Trades = Last,
    OpenInterest = 8,
    // the chart centre's names: trades history, a symbol's quotes as market depth, the bid/ask midpoint
    LastAndVolume = Last,
    MarketDepth = 9,
    BidAskAverage = Midpoint,
    Depth = 11, // the alert lines' market-depth charts; its own value: the alert maps it apart from MarketDepth
    News = 10, // the alert lines' news charts
    AskBid = BidAsk, // the chart alerts' name
    // the TPO chart's name
    UpDown = 120,
}
