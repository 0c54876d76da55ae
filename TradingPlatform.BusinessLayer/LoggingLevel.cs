namespace TradingPlatform.BusinessLayer;

/// <summary>Kind of a log entry.</summary>
public enum LoggingLevel
{
    System,
    Error,
    Trading,
    Info,
    Verbose,
    Debug,
    Trace,
    Warning,
    Critical,
    Exception,
    Information,
    Important,
    LoadingHistory,
    DataLatency,
    Application,
    TimeStamp,
    High,
    Order,
    OrderFill,
    Strategy,
    Helpers,
    UI, // the chart trading tools' messages to the user
    Ok, // a step that succeeded (the strategies manager's log shows it in the success colour)
    Medium = Warning, // 046's backtest panel: a result folder it can't read
}
