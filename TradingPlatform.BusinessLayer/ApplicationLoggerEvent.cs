namespace TradingPlatform.BusinessLayer;

/// <summary>A log entry of the application's logger: the text, the source (connection) it came from and the exception's details.</summary>
public class ApplicationLoggerEvent : LoggerEvent
{
    public string Message { get; set; }
    public string ConnectionName { get; set; }
    public Exception Exception { get; set; }
}
