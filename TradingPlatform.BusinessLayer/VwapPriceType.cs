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
    HLCC, // the VWAP settings' name
}
