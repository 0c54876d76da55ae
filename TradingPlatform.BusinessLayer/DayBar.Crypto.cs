namespace TradingPlatform.BusinessLayer;

public partial class DayBar
{
    public double Mark { get; set; } = double.NaN;
    public double FundingRate { get; set; } = double.NaN;
    public DateTime FundingTime { get; set; }

    /// <summary>The day's traded value in the quoting asset.</summary>
    public double QuoteAssetVolume { get; set; } = double.NaN;
}
