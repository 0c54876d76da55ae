namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>The symbol's own history metadata (from its message); null where its connection's applies.</summary>
    public HistoryMetadata HistoryMetadata { get; internal set; }
}
