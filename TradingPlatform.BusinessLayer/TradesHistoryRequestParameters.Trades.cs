namespace TradingPlatform.BusinessLayer;

public partial class TradesHistoryRequestParameters
{
    /// <summary>Load the period from the vendor again, past the trades the connection keeps (the trades panel's "Reload from server").</summary>
    public bool ForceReload { get; set; }
}
