namespace TradingPlatform.BusinessLayer;

public partial class PingResult
{
    /// <summary>The round trip of one request to the vendor's server, as the vendor measured it.</summary>
    public TimeSpan RoundTripTime { get; set; }
}
