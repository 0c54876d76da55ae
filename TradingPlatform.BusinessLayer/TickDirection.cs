namespace TradingPlatform.BusinessLayer;

/// <summary>Which way a price moved from the one before it.</summary>
public enum TickDirection
{
    None,
    Up,
    Down,

    // The same directions under the names other callers use.
    PlusTick = Up,
    MinusTick = Down,
    NoChanged = None,
    Unknown = None,
    UpTick = Up,
    DownTick = Down,
    Nochange = None,
    Uptick = Up,
    Downtick = Down,
    Steady = None,
    Undefined = None,
}
