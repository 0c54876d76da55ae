namespace TradingPlatform.BusinessLayer;

public partial class Level2Quote
{
    /// <summary>The implied (spread-derived) size at the level's price, where the exchange reports one.</summary>
    public double ImpliedSize { get; set; }
}
