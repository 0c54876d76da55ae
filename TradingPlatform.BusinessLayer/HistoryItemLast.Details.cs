namespace TradingPlatform.BusinessLayer;

public partial class HistoryItemLast
{
    /// <summary>The trade's value in the quoting asset.</summary>
    public double QuoteAssetVolume { get; set; } = double.NaN;

    public HistoryItemLast()
    { }

    /// <summary>The history item of a market trade: its price, size, side and time.</summary>
    public HistoryItemLast(Last last)
    {
        this.Price = last.Price;
        this.Volume = last.Size;
        this.AggressorFlag = last.AggressorFlag;
        this.QuoteAssetVolume = last.QuoteAssetVolume;
        this.TicksLeft = last.Time.Ticks;
    }
}
