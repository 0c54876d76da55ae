namespace TradingPlatform.BusinessLayer;

public partial class HistoryRequestParameters
{
    /// <summary>Whether bars are to start at the vendor's session boundaries (see <see cref="HistoryMetadataConstants.SessionBoundaryAggregation"/>).</summary>
    public NewBarOnSessionBoundaryType NewBarOnSessionBoundaryType { get; set; }
}
