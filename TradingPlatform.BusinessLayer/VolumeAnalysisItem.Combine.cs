namespace TradingPlatform.BusinessLayer;

public partial class VolumeAnalysisItem
{
    /// <summary>Adds another item's trades and volumes to this one (two parts of the same price level or bar).</summary>
    public void Combine(VolumeAnalysisItem other)
    {
        if (other == null)
            return;
        this.Trades += other.Trades;
        this.BuyTrades += other.BuyTrades;
        this.SellTrades += other.SellTrades;
        this.Volume += other.Volume;
        this.BuyVolume += other.BuyVolume;
        this.SellVolume += other.SellVolume;
        this.MaxOneTradeVolume = Math.Max(this.MaxOneTradeVolume, other.MaxOneTradeVolume);
        this.MinDelta = Math.Min(this.MinDelta, other.MinDelta);
        this.MaxDelta = Math.Max(this.MaxDelta, other.MaxDelta);
    }
}
