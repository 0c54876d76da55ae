namespace TradingPlatform.BusinessLayer;

public enum VwapPriceType
{
    Close,
    Open,
    High,
    Low,
    Median,
    Typical,
    Weighted,
}
