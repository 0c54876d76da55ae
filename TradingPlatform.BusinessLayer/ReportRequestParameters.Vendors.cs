namespace TradingPlatform.BusinessLayer;

/// <summary>The report asked for, with its settings filled in.</summary>
public partial class ReportRequestParameters
{
    public MessageReportType ReportType { get; set; }
}
