namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageSymbol
{
    /// <summary>History metadata of this symbol where it differs from its connection's.</summary>
    public HistoryMetadata HistoryMetadata { get; set; }
}
