namespace TradingPlatform.BusinessLayer;

/// <summary>A report the program offers (as a vendor's report metadata describes it).</summary>
public partial class ReportType : MessageReportType
{
}
