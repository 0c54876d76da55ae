namespace TradingPlatform.BusinessLayer;

public sealed partial class LoggersManager
{
    /// <summary>An entry with a short text (Event) and its details (Message).</summary>
    public void Log(string message, string details, LoggingLevel level = LoggingLevel.System, string connectionName = null)
        => this.Add(new ApplicationLoggerEvent
        {
            Date = DateTime.UtcNow,
            Type = level,
            Event = message,
            Message = details ?? message,
            ConnectionName = connectionName
        });
}
