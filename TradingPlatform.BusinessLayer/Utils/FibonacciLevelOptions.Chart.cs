namespace TradingPlatform.BusinessLayer.Utils;

public partial class FibonacciLevelOptions
{
    /// <summary>Where the chart's drawing tool last drew this level (screen x/y values set by the tool's view; null
    /// before the first draw). Read back for hit tests.</summary>
    public int[] screenPoints;
}
