namespace TradingPlatform.BusinessLayer;

public partial class Last
{
    public string Buyer { get; set; }
    public string Seller { get; set; }
    public double OpenInterest { get; set; } = double.NaN;

    /// <summary>The trade's value in the quoting asset (price times size for linear instruments).</summary>
    public double QuoteAssetVolume { get; set; } = double.NaN;
}
