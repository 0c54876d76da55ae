namespace TradingPlatform.BusinessLayer;

/// <summary>Whether a connection answers, and how fast.</summary>
public partial class PingResult
{
    public PingEnum State { get; set; }
    public TimeSpan? PingTime { get; set; }

    public static PingResult Disconnected() => new() { State = PingEnum.Disconnected };
}
