namespace TradingPlatform.BusinessLayer;

public partial class HistoryItemTimeStatistics
{
    public HistoryItemTimeStatistics() { }

    /// <summary>A copy of a bar's statistics: its volumes, trade counts and time.</summary>
    public HistoryItemTimeStatistics(HistoryItemTimeStatistics other)
    {
        this.TicksLeft = other.TicksLeft;
        this.TicksRight = other.TicksRight;
        this.Volume = other.Volume;
        this.BuyVolume = other.BuyVolume;
        this.SellVolume = other.SellVolume;
        this.Trades = other.Trades;
        this.BuyTrades = other.BuyTrades;
        this.SellTrades = other.SellTrades;
    }
}
