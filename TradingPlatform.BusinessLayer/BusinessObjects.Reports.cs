namespace TradingPlatform.BusinessLayer;

public partial class BusinessObjects
{
    private List<ReportType> reportTypes;

    /// <summary>
    /// The reports the connection's vendor serves, read from its reports metadata on first use while connected (none
    /// while not connected). Each also joins the core's ReportTypes.
    /// </summary>
    public IList<ReportType> ReportTypes
    {
        get
        {
            if (this.reportTypes != null)
                return this.reportTypes;
            if (this.connection == null || !this.connection.Connected || this.connection.Vendor == null)
                return new List<ReportType>();

            var types = (this.connection.Vendor.GetReportsMetaData(CancellationToken.None) ?? new List<MessageReportType>())
                .Select(m => m as ReportType ?? new ReportType { Id = m.Id, Name = m.Name, Parameters = m.Parameters })
                .ToList();
            foreach (var type in types)
            {
                type.ConnectionId = this.connection.Id;
                Core.Instance.ReportTypes.Add(type);
            }
            return this.reportTypes = types;
        }
    }
}
