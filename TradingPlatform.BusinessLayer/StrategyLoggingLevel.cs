namespace TradingPlatform.BusinessLayer;

public enum StrategyLoggingLevel
{
    Info,
    Trading,
    Error,
    Debug,
    Trace,
}
