namespace TradingPlatform.BusinessLayer;

public partial class ReportRequestParameters
{
    /// <summary>Cancels the vendor's work on the report.</summary>
    public CancellationToken CancellationToken { get; set; }
}
