namespace TradingPlatform.BusinessLayer;

/// <summary>A kind of report a vendor generates.</summary>
public partial class MessageReportType
{
}
