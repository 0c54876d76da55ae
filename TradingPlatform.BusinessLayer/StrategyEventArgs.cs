namespace TradingPlatform.BusinessLayer;

public delegate void StrategyEventHandler(Strategy strategy, StrategyEventArgs e);

/// <summary>What happened to a strategy: its new state, or the log entry it wrote.</summary>
public class StrategyEventArgs : EventArgs
{
    public StrategyState StrategyState { get; }
    public LoggerEvent LoggerEvent { get; }

    public StrategyEventArgs(StrategyState strategyState, LoggerEvent loggerEvent = null)
    {
        this.StrategyState = strategyState;
        this.LoggerEvent = loggerEvent;
    }
}
