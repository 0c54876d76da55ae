namespace TradingPlatform.BusinessLayer;

public partial class ReportRequestParameters
{
    /// <summary>Where a long report load tells how far it got (0 to 100); the loads report to it unasked, so a request
    /// that names none (the reports panel's) still has one.</summary>
    public IProgress<float> Progress { get; set; } = new Progress<float>();
}
