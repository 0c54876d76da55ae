namespace TradingPlatform.BusinessLayer;

/// <summary>What a symbol map is to be added or updated with: its tradable symbol and the symbols that serve its data.</summary>
public class SymbolMappingParameters
{
    public Symbol TradableSymbol { get; set; }
    public bool IsActive { get; set; } = true;
    public Symbol QuotesSymbol { get; set; }
    public Symbol TickHistorySymbol { get; set; }
    public Symbol MinuteHistorySymbol { get; set; }
    public Symbol DayHistorySymbol { get; set; }
    public Symbol VolumeAnalysisSymbol { get; set; }

    public SymbolMappingParameters(Symbol tradableSymbol)
    {
        this.TradableSymbol = tradableSymbol;
    }

    /// <summary>The parameters of an existing map.</summary>
    public SymbolMappingParameters(SymbolMap map)
        : this(map.TradableSymbol)
    {
        this.IsActive = map.IsActive;
        this.QuotesSymbol = map.QuotesSymbol;
        this.TickHistorySymbol = map.TickHistorySymbol;
        this.MinuteHistorySymbol = map.MinuteHistorySymbol;
        this.DayHistorySymbol = map.DayHistorySymbol;
        this.VolumeAnalysisSymbol = map.VolumeAnalysisSymbol;
    }

    internal SymbolMapState ToState() => new()
    {
        IsActive = this.IsActive,
        TradableSymbol = this.TradableSymbol,
        QuotesSymbol = this.QuotesSymbol,
        TickHistorySymbol = this.TickHistorySymbol,
        MinuteHistorySymbol = this.MinuteHistorySymbol,
        DayHistorySymbol = this.DayHistorySymbol,
        VolumeAnalysisSymbol = this.VolumeAnalysisSymbol,
    };
}
