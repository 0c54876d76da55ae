using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>One trade of the market in a tick history.</summary>
[ProtoContract]
public partial class HistoryItemLast : HistoryItem
{
    [ProtoMember(1)]
    public double Price { get; set; }
    [ProtoMember(2)]
    public double Volume { get; set; }
    [ProtoMember(3)]
    public AggressorFlag AggressorFlag { get; set; }

    public override double this[PriceType priceType] => priceType switch
    {
        PriceType.Open or PriceType.High or PriceType.Low or PriceType.Close or PriceType.Last
            or PriceType.Median or PriceType.Typical or PriceType.Weighted => this.Price,
        PriceType.Volume => this.Volume,
        PriceType.Ticks => 1,
        PriceType.Aggressor => (int)this.AggressorFlag,
        PriceType.TickDirection => (int)this.TickDirection,
        PriceType.OpenInterest => this.OpenInterest,
        PriceType.FundingRate => this.FundingRate,
        PriceType.QuoteAssetVolume => this.QuoteAssetVolume,
        _ => double.NaN
    };
}
