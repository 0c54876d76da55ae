namespace TradingPlatform.BusinessLayer;

/// <summary>How the quantity of an instrument is counted.</summary>
public enum SymbolQuotingType
{
    LotSize,
    Money,
    Fixed,
    /// <summary>Quantities are in the product asset, prices in the quoting asset.</summary>
    Quote = 100,
}
