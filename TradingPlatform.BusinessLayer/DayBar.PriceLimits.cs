namespace TradingPlatform.BusinessLayer;

public partial class DayBar
{
    /// <summary>The highest price the exchange accepts now (its price band), NaN where it gives none.</summary>
    public double TopPriceLimit { get; set; } = double.NaN;

    /// <summary>The lowest price the exchange accepts now (its price band), NaN where it gives none.</summary>
    public double BottomPriceLimit { get; set; } = double.NaN;
}
