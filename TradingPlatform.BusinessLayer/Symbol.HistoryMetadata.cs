namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    private HistoryMetadata historyMetadata;

    /// <summary>The symbol's own history metadata (from its message), else its connection's.</summary>
    public HistoryMetadata HistoryMetadata { get => this.historyMetadata ?? this.Connection?.HistoryMetaData; internal set => this.historyMetadata = value; }
}
