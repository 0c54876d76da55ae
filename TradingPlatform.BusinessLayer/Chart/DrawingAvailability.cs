namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>Where a drawing is shown: on this chart only, on every chart of the symbol, on every symbol, on every time frame.</summary>
public enum DrawingAvailability
{
    Local,
    Graphic,
    Symbol,
    ForCurrentSymbol,
    SymbolGlobal,
    Global,
    ForAllSymbols,
    ForAllUsers,
    All,
    AllIntervals,
    IntervalsOnly,
    Static,
    Dynamic,
}
