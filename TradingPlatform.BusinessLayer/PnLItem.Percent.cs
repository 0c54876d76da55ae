namespace TradingPlatform.BusinessLayer;

public partial class PnLItem
{
    /// <summary>The value as a percentage (of the position's cost), where the vendor gives one.</summary>
    public double ValuePercent { get; set; } = double.NaN;
}
