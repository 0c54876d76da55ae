namespace TradingPlatform.BusinessLayer;

public partial class ConnectionInfo
{
    /// <summary>The connection is connected when the program starts.</summary>
    public bool AutoConnect { get; set; }
}
