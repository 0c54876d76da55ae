namespace TradingPlatform.BusinessLayer;

public partial class ConnectionInfo
{
    /// <summary>Whether the connection's vendor trades (set by the vendors that say so).</summary>
    public bool HasTradingSupport { get; set; }
}
