namespace TradingPlatform.BusinessLayer.Options;

/// <summary>Which price of an option its implied volatility is found from.</summary>
public enum OptionPriceType
{
    Bid,
    Ask,
    Last,
    MiddlePrice,
    IV, // the analyzer asks whether greeks can be drawn from a volatility (no option price needed)
    Mid = MiddlePrice, // the option watchlist's name for (Bid+Ask)/2
}
