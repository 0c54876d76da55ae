namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>The last trading day of a derivative contract (056 sets it on option strikes).</summary>
public partial class MessageSymbolInfo
{
    public DateTime LastTradingDate { get; set; }
}
