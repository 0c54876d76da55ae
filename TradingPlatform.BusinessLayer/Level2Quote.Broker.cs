namespace TradingPlatform.BusinessLayer;

public partial class Level2Quote
{
    /// <summary>The market maker or exchange that shows the order.</summary>
    public string Broker { get; set; }
}
