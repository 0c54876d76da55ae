namespace TradingPlatform.BusinessLayer;

/// <summary>A request for the volume analysis of one symbol over a period.</summary>
public partial class VolumeAnalysisByPeriodRequestParameters
{
    public string SymbolId { get; set; }
    public CancellationToken CancellationToken { get; set; }

    /// <summary>A copy to change (e.g. its symbol id) without touching the caller's request.</summary>
    public VolumeAnalysisByPeriodRequestParameters Copy => (VolumeAnalysisByPeriodRequestParameters)this.MemberwiseClone();
}
