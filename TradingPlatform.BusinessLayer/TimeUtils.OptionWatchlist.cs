namespace TradingPlatform.BusinessLayer;

public sealed partial class TimeUtils
{
    private static readonly DateTime startTerminalDateTimeUtc = System.Diagnostics.Process.GetCurrentProcess().StartTime.ToUniversalTime();

    /// <summary>When the program (the terminal) started, in UTC (046's option watchlist reads the trades since then).</summary>
    public DateTime StartTerminalDateTimeUtc => startTerminalDateTimeUtc;
}
