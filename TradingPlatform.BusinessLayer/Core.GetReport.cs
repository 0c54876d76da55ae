namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    /// <summary>
    /// Asks the vendor of the report type's connection for the report (its type and settings as the request holds them)
    /// and returns it with its rows; null where the connection is gone or not connected, or the vendor gives none.
    /// </summary>
    public Report GetReport(ReportRequestParameters parameters)
    {
        var reportType = parameters?.ReportType as ReportType;
        var connection = reportType?.ConnectionId == null ? null : this.Connections.All.FirstOrDefault(c => c.Id == reportType.ConnectionId);
        if (connection == null || !connection.Connected || connection.Vendor == null)
            return null;
        return connection.Vendor.GenerateReport(parameters);
    }
}
