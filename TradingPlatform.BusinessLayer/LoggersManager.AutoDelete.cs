namespace TradingPlatform.BusinessLayer;

public sealed partial class LoggersManager
{
    /// <summary>Whether log entries older than <see cref="AutoDeletePeriod"/> days are deleted.</summary>
    public bool EnableAutoDeleting { get; set; }

    /// <summary>The age (days) after which log entries are deleted, while <see cref="EnableAutoDeleting"/> is on.</summary>
    public int AutoDeletePeriod { get; set; } = 30;
}
