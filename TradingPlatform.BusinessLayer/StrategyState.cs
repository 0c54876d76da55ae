namespace TradingPlatform.BusinessLayer;

/// <summary>Run state of a strategy.</summary>
public enum StrategyState
{
    NotStarted,
    Launching,
    Running,
    PendingStop,
    Stopped,
    Removing,
    /// <summary>A strategy held without being stopped (046's control center counts it as running algo logic).</summary>
    Paused,
}
