namespace TradingPlatform.BusinessLayer;

/// <summary>One log entry: when, of what kind, and its text.</summary>
public class LoggerEvent
{
    public DateTime Date { get; set; }
    public LoggingLevel Type { get; set; }
    public string Event { get; set; }

    public override string ToString() => $"{this.Date:O} {this.Type} {this.Event}";
}
