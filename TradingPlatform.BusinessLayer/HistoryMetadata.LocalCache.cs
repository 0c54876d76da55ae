namespace TradingPlatform.BusinessLayer;

public partial class HistoryMetadata
{
    /// <summary>Whether loaded history may be kept in the platform's local history cache (off for replaying and backtest vendors).</summary>
    public bool UseHistoryLocalCache { get; set; } = true;
}
