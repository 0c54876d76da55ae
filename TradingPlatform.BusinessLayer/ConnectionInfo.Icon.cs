namespace TradingPlatform.BusinessLayer;

public partial class ConnectionInfo
{
    /// <summary>The path of the connection's icon, as its vendor gives it.</summary>
    public string IconPath { get; set; }
}
