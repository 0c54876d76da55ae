namespace TradingPlatform.BusinessLayer;

/// <summary>A report a vendor generated.</summary>
public partial class Report
{
}
