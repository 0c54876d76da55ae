namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    private readonly List<ReportType> reportTypes = new();

    /// <summary>The report types the program offers; a connection adds those of its vendor.</summary>
    public IList<ReportType> ReportTypes => this.reportTypes;
}
