namespace TradingPlatform.BusinessLayer;

/// <summary>A symbol map added, changed or removed; PreviousState is the map before a change.</summary>
public class SymbolsMappingEventArgs : EventArgs
{
    public SymbolMap SymbolMap { get; }
    public SymbolMapState PreviousState { get; }

    public SymbolsMappingEventArgs(SymbolMap symbolMap, SymbolMapState previousState = default)
    {
        this.SymbolMap = symbolMap;
        this.PreviousState = previousState;
    }
}
