namespace TradingPlatform.BusinessLayer;

public partial class ConnectionInfo
{
    /// <summary>Whether the connection screen offers the choice of a demo or a real account (035's Oanda).</summary>
    public bool ShowDemoAccountChoose { get; set; }
}
