namespace TradingPlatform.BusinessLayer;

/// <summary>The kind of a market-data message.</summary>
public enum MessageType
{
    Unknown,
    Quote,
    Last,
    Mark,
    DOMQuote,
    Level2,
    DayBar,
}
