namespace TradingPlatform.BusinessLayer;

public partial class DayBar
{
    /// <summary>The day's average traded price (NaN where the vendor sends none).</summary>
    public double AverageTradedPrice { get; set; } = double.NaN;
}
