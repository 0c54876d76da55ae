namespace TradingPlatform.BusinessLayer;

/// <summary>The volume profile of one bar in a volume-profile history: the volume traded at each price.</summary>
public partial class HistoryItemVolumeProfile : HistoryItem
{
    public Dictionary<double, VolumeDataItem> PriceLevels { get; set; } = new();

    public override double this[PriceType priceType] => priceType switch
    {
        PriceType.Volume => this.PriceLevels.Values.Sum(l => double.IsNaN(l.Volume) ? 0 : l.Volume),
        PriceType.Ticks => this.PriceLevels.Values.Sum(l => l.Trades),
        _ => double.NaN
    };
}
