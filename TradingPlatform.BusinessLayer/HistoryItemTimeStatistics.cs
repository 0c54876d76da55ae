namespace TradingPlatform.BusinessLayer;

/// <summary>The trade statistics of one bar in a time-statistics history.</summary>
public partial class HistoryItemTimeStatistics : HistoryItem
{
    public double Volume { get; set; } = double.NaN;
    public double BuyVolume { get; set; } = double.NaN;
    public double SellVolume { get; set; } = double.NaN;
    public int Trades { get; set; }
    public int BuyTrades { get; set; }
    public int SellTrades { get; set; }

    public override double this[PriceType priceType] => priceType switch
    {
        PriceType.Volume => this.Volume,
        PriceType.Ticks => this.Trades,
        _ => double.NaN
    };
}
