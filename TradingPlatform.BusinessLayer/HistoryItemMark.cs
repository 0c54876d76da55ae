using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>One mark price in a tick history of type Mark.</summary>
[ProtoContract]
public partial class HistoryItemMark : HistoryItem
{
    [ProtoMember(1)]
    public double Price { get; set; }
    [ProtoMember(2)]
    public double Volume { get; set; }

    public override double this[PriceType priceType] => priceType switch
    {
        PriceType.Open or PriceType.High or PriceType.Low or PriceType.Close or PriceType.Last or PriceType.Mark
            or PriceType.Median or PriceType.Typical or PriceType.Weighted => this.Price,
        PriceType.Volume => this.Volume,
        PriceType.Ticks => 1,
        _ => double.NaN
    };
}
