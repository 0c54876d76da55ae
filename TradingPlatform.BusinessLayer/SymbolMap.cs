namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Maps a tradable symbol to other symbols that serve its data (quotes, tick/minute/day history, volume analysis), e.g.
/// a thinly traded contract shown with the quotes of a liquid one.
/// </summary>
public class SymbolMap : IUniqueID
{
    public string Id { get; }
    public bool IsActive { get; set; } = true;
    public Symbol TradableSymbol { get; set; }
    public Symbol QuotesSymbol { get; set; }
    public Symbol TickHistorySymbol { get; set; }
    public Symbol MinuteHistorySymbol { get; set; }
    public Symbol DayHistorySymbol { get; set; }
    public Symbol VolumeAnalysisSymbol { get; set; }

    public SymbolMap(Symbol tradableSymbol, string id = null)
    {
        this.Id = id ?? Guid.NewGuid().ToString();
        this.TradableSymbol = tradableSymbol;
    }

    public SymbolMapState GetState() => new()
    {
        IsActive = this.IsActive,
        TradableSymbol = this.TradableSymbol,
        QuotesSymbol = this.QuotesSymbol,
        TickHistorySymbol = this.TickHistorySymbol,
        MinuteHistorySymbol = this.MinuteHistorySymbol,
        DayHistorySymbol = this.DayHistorySymbol,
        VolumeAnalysisSymbol = this.VolumeAnalysisSymbol,
    };

    internal void Apply(SymbolMapState state)
    {
        this.IsActive = state.IsActive;
        this.TradableSymbol = state.TradableSymbol;
        this.QuotesSymbol = state.QuotesSymbol;
        this.TickHistorySymbol = state.TickHistorySymbol;
        this.MinuteHistorySymbol = state.MinuteHistorySymbol;
        this.DayHistorySymbol = state.DayHistorySymbol;
        this.VolumeAnalysisSymbol = state.VolumeAnalysisSymbol;
    }

    /// <summary>The map's id (a table keeps its row under it).</summary>
    public string UniqueId => this.Id;

    /// <summary>The distinct symbols the map takes data from (quotes, histories, volume analysis), those that are set.</summary>
    public List<Symbol> GetMappedSymbols() => new[] { this.QuotesSymbol, this.TickHistorySymbol, this.MinuteHistorySymbol, this.DayHistorySymbol, this.VolumeAnalysisSymbol }
        .Where(s => s != null)
        .Distinct()
        .ToList();
}
