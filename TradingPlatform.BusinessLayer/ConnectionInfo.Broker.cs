namespace TradingPlatform.BusinessLayer;

public partial class ConnectionInfo
{
    /// <summary>A broker's own connection the program ships with (a preset of a vendor for one broker).</summary>
    public bool IsBuiltinBroker { get; set; }
}
