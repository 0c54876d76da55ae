namespace TradingPlatform.BusinessLayer;

public partial class PnL
{
    /// <summary>Swaps (overnight financing) charged on the position.</summary>
    public PnLItem Swaps { get; set; }
}
