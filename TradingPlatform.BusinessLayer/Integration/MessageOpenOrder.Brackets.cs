namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageOpenOrder
{
    /// <summary>The trailing distance (in ticks) of a trailing stop.</summary>
    public double TrailOffset { get; set; } = double.NaN;

    /// <summary>The stop-losses and take-profits to place when the order fills.</summary>
    public List<SlTpHolder> StopLossItems { get; set; } = new();
    public List<SlTpHolder> TakeProfitItems { get; set; } = new();
}
