namespace TradingPlatform.BusinessLayer;

/// <summary>Kind of a trading session.</summary>
public enum SessionType
{
    Main,
    PreMarket,
    PostMarket,
    Other,
}
