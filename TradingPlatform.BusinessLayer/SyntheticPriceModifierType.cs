namespace TradingPlatform.BusinessLayer;

/// <summary>How a synthetic's legs make its price.</summary>
public enum SyntheticPriceModifierType
{
    /// <summary>Not chosen (the synthetics screen offers every value but this first one); the parts are summed.</summary>
    None,
    Addition,
    Multiplication,
    Multiply = Multiplication, // the option watchlist's name
}
