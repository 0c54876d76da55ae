namespace TradingPlatform.BusinessLayer;

public partial class PnLItem
{
    /// <summary>The asset the amount is in (its precision formats the amount).</summary>
    public Asset Asset { get; set; }
}
