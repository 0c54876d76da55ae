namespace TradingPlatform.BusinessLayer;

/// <summary>A logger of its own (a backtest result's log, from LoggersManager.GetLogger): writes entries and reads them back by date.</summary>
public interface ILogger : IDisposable
{
    void Log(string message, DateTime date, LoggingLevel level);

    IEnumerable<LoggerEvent> GetHistory(DateTime from, DateTime to);
}
