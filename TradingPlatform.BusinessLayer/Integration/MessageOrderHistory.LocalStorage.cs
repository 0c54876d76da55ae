namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageOrderHistory
{
    /// <summary>The trailing distance of a trailing-stop order (NaN for other orders).</summary>
    public double TrailOffset { get; set; } = double.NaN;
}
