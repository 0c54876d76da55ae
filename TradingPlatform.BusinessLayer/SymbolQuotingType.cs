namespace TradingPlatform.BusinessLayer;

/// <summary>How the quantity of an instrument is counted.</summary>
public enum SymbolQuotingType
{
    LotSize,
    Money,
    Fixed,
}
