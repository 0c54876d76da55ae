namespace TradingPlatform.BusinessLayer;

/// <summary>How a synthetic's legs make its price.</summary>
public enum SyntheticPriceModifierType
{
    Addition,
    Multiplication,
}
