namespace MarketReplayPanel.Business;

/// <summary>
/// Caching is a separate state from Running, entered while data is prepared.
/// </summary>
internal enum BacktesterState
{
    Stopped = 0,
    Running = 1,
    Pause = 2,
    Caching = 3,
    Initing = 4 // the panel shows it as an active replay; nothing sets it here
}
