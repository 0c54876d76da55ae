namespace TradingPlatform.BusinessLayer;

public sealed partial class SymbolsMappingManager
{
    /// <summary>
    /// The symbol whose history serves a tradable symbol's bars of the given period through its active map: the tick
    /// history symbol for tick and second bars, the minute one for minute and hour bars, the day one for longer bars
    /// (046's chart panel lists that symbol's connections among its own). False where no active map sets one.
    /// </summary>
    public bool TryGetHistorySymbol(Symbol symbol, Period period, out Symbol historySymbol)
    {
        historySymbol = null;
        if (symbol == null)
            return false;
        var map = this.AllMaps.FirstOrDefault(m => m.IsActive && Equals(m.TradableSymbol, symbol));
        if (map == null)
            return false;
        historySymbol = period.BasePeriod switch
        {
            BasePeriod.Tick or BasePeriod.Second or BasePeriod.Millisecond => map.TickHistorySymbol,
            BasePeriod.Minute or BasePeriod.Hour => map.MinuteHistorySymbol,
            _ => map.DayHistorySymbol,
        };
        return historySymbol != null;
    }
}
