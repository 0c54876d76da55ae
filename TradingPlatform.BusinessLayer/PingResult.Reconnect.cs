namespace TradingPlatform.BusinessLayer;

public partial class PingResult
{
    /// <summary>Set by a vendor whose failed ping should end the reconnect attempts (false keeps them going).</summary>
    public bool StopReconnecting { get; set; }
}
