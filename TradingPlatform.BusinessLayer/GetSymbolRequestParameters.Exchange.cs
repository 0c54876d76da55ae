namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The contract key of a non-fixed option request (056 matches it with the option chain's expiration date, a Unix
/// time in milliseconds).
/// </summary>
public partial class GetSymbolRequestParameters
{
    public long Exchange { get; set; }
}
