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
    /// <summary>Bars the source builds itself (e.g. crypto bars), not built from trades here.</summary>
    Bar = 100,
}
