namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The application's logger: keeps the entries of this run and raises NewLog for each; entries below
/// CurrentLogLevel's importance are still kept (the level is a filter for listeners that ask for it).
/// </summary>
public sealed partial class LoggersManager
{
    private const int MAX_HISTORY = 10000;
    private readonly List<ApplicationLoggerEvent> history = new();

    public event Action<ApplicationLoggerEvent> NewLog;

    public LoggingLevel CurrentLogLevel { get; set; } = LoggingLevel.System;

    public void Log(string message, LoggingLevel level = LoggingLevel.System, string connectionName = null)
        => this.Add(new ApplicationLoggerEvent
        {
            Date = DateTime.UtcNow,
            Type = level,
            Event = message,
            Message = message,
            ConnectionName = connectionName
        });

    public void Log(Exception exception, string message = null, LoggingLevel level = LoggingLevel.Error, string connectionName = null)
        => this.Add(new ApplicationLoggerEvent
        {
            Date = DateTime.UtcNow,
            Type = level,
            Event = message ?? exception?.Message,
            Message = exception?.ToString(),
            ConnectionName = connectionName,
            Exception = exception
        });

    /// <summary>Entries of this run between two times (UTC), oldest first.</summary>
    public IList<ApplicationLoggerEvent> GetHistory(DateTime from, DateTime to)
    {
        lock (this.history)
            return this.history.Where(e => e.Date >= from && e.Date <= to).ToList();
    }

    private void Add(ApplicationLoggerEvent loggerEvent)
    {
        lock (this.history)
        {
            this.history.Add(loggerEvent);
            if (this.history.Count > MAX_HISTORY)
                this.history.RemoveAt(0);
            if (this.EnableAutoDeleting)
                this.history.RemoveAll(e => e.Date < loggerEvent.Date.AddDays(-this.AutoDeletePeriod));
        }

        try
        {
            this.NewLog?.Invoke(loggerEvent);
        }
        catch
        {
            // a failing listener must not break the code that logs
        }
    }
}
