namespace TradingPlatform.BusinessLayer;

/// <summary>Side of a book level.</summary>
public enum QuotePriceType
{
    Bid,
    Ask,
}
