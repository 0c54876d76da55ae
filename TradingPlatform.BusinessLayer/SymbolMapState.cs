namespace TradingPlatform.BusinessLayer;

/// <summary>A snapshot of a symbol map: whether it is on, and which symbol serves each kind of data of the tradable one.</summary>
public struct SymbolMapState
{
    public bool IsActive { get; set; }
    public Symbol TradableSymbol { get; set; }
    public Symbol QuotesSymbol { get; set; }
    public Symbol TickHistorySymbol { get; set; }
    public Symbol MinuteHistorySymbol { get; set; }
    public Symbol DayHistorySymbol { get; set; }
    public Symbol VolumeAnalysisSymbol { get; set; }
}
