namespace TradingPlatform.BusinessLayer;

/// <summary>A request for one report of a vendor.</summary>
public partial class ReportRequestParameters
{
}
