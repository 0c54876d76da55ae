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
}
