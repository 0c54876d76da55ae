namespace TradingPlatform.BusinessLayer.Options;

/// <summary>Which price of an option its implied volatility is found from.</summary>
public enum OptionPriceType
{
    Bid,
    Ask,
    Last,
    MiddlePrice,
}
