namespace TradingPlatform.BusinessLayer;

/// <summary>How an additional info value is shown.</summary>
public enum AdditionalInfoItemFormatingType
{
    None,
    Double,
    Percent,
    Money,
}
