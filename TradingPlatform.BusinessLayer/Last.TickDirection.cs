namespace TradingPlatform.BusinessLayer;

public partial class Last
{
    /// <summary>Whether the trade's price went up or down from the previous trade's.</summary>
    public TickDirection TickDirection { get; set; }
}
