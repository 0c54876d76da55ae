namespace TradingPlatform.BusinessLayer;

public partial class HistoryMetadata
{
    /// <summary>Whether the vendor's trades carry their own tick direction.</summary>
    public bool ServerSideTickDirectionAvailable { get; set; }
}
