namespace TradingPlatform.BusinessLayer;

public partial class HistoryRequestParameters
{
    /// <summary>How far the load of this request has come; the symbol's GetHistory sets it to 100 when the load ends.</summary>
    public PercentageProgress ProgressInfo { get; set; } = new();
}
