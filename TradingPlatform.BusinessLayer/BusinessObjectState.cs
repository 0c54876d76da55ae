namespace TradingPlatform.BusinessLayer;

/// <summary>Whether an object is one of a connection's real objects or a placeholder made without it.</summary>
public enum BusinessObjectState
{
    Real,
    Fake,
    Deleted,
    Fully,
    Fine = Real,
    Fabricated = Fake, // the heat map's name for a stand-in symbol made from saved info, not a connection's
    Disconnected,
    // 046's Trading Simulator panel's name
    Active = Real,
    // a symbol whose trading is off (the option positions panel disables adding its underlier)
    TradingDisabled = 100,
    // the chart's names: a symbol complete with its own data; a removed object
    Complete = 5,
    Removed = Deleted,
    // the chart renderers' names: a symbol of a live connection; one no longer served
    Connected = Real,
    Closed = Deleted,
    // the TPO chart's names: a symbol being removed, a symbol still being built
    PendingDelete = 50,
    Building = 51,
    // 046's backtest panel: a symbol of a live connection (only those get fee parameters); a hidden symbol,
    // never offered as the strategy's symbol (nothing here hides one)
    Fair = Real,
    Hidden = 202,
    Fictitious = Fake, // 046's event trading panel: a stand-in symbol
    Deleting = PendingDelete, // the DOM surface's book provider: a symbol being removed
}
