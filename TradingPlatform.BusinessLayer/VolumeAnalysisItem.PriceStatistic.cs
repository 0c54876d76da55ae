namespace TradingPlatform.BusinessLayer;

// The per-price figures 046's price statistic panel shows.
public partial class VolumeAnalysisItem
{
    public double BuyVolumePercent => this.GetValue(VolumeAnalysisField.BuyVolumePercent);
    public double SellVolumePercent => this.GetValue(VolumeAnalysisField.SellVolumePercent);
    public double DeltaPercent => this.GetValue(VolumeAnalysisField.DeltaPercent);
    public double AverageSize => this.GetValue(VolumeAnalysisField.AverageSize);
    public double AverageBuySize => this.GetValue(VolumeAnalysisField.AverageBuySize);
    public double AverageSellSize => this.GetValue(VolumeAnalysisField.AverageSellSize);

    /// <summary>The largest single trade as a share of the item's volume.</summary>
    public double MaxOneTradeVolumePercent => Percent(this.MaxOneTradeVolume, this.Volume);

    /// <summary>The volumes of the trades at or above the calculation's volume filter (none where no filter is set).</summary>
    public double FilteredTotalVolume { get; set; }
    public double FilteredBuyVolume { get; set; }
    public double FilteredSellVolume { get; set; }

    public double FilteredTotalVolumePercent => Percent(this.FilteredTotalVolume, this.Volume);
    public double FilteredBuyVolumePercent => Percent(this.FilteredBuyVolume, this.Volume);
    public double FilteredSellVolumePercent => Percent(this.FilteredSellVolume, this.Volume);

    /// <summary>Counts a trade that passed the volume filter into the filtered volumes.</summary>
    internal void AddFiltered(HistoryItemLast trade, AggressorFlag side)
    {
        this.FilteredTotalVolume += trade.Volume;
        if (side == AggressorFlag.Buy)
            this.FilteredBuyVolume += trade.Volume;
        else if (side == AggressorFlag.Sell)
            this.FilteredSellVolume += trade.Volume;
    }
}
