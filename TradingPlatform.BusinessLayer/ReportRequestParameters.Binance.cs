namespace TradingPlatform.BusinessLayer;

public partial class ReportRequestParameters
{
    /// <summary>Where a long report load tells how far it got (0 to 100).</summary>
    public IProgress<float> Progress { get; set; }
}
