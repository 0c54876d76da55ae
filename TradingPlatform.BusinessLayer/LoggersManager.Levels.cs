namespace TradingPlatform.BusinessLayer;

public sealed partial class LoggersManager
{
    /// <summary>Logs an exception at the given level (callers name the level loggingLevel).</summary>
    public void Log(Exception exception, LoggingLevel loggingLevel) => this.Log(exception, null, loggingLevel);
}
