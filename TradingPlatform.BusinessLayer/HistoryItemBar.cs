using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>A bar: open, high, low, close, volume and ticks over a time span.</summary>
[ProtoContract]
public partial class HistoryItemBar : HistoryItem
{
    [ProtoMember(1)]
    public double Open { get; set; }
    [ProtoMember(2)]
    public double High { get; set; }
    [ProtoMember(3)]
    public double Low { get; set; }
    [ProtoMember(4)]
    public double Close { get; set; }
    [ProtoMember(5)]
    public double Volume { get; set; }
    [ProtoMember(6)]
    public long Ticks { get; set; }
    [ProtoMember(7)]
    public double OpenInterest { get; set; }
    [ProtoMember(8)]
    public double QuoteAssetVolume { get; set; }
    [ProtoMember(9)]
    public double FundingRate { get; set; } = double.NaN;

    public double Median => (this.High + this.Low) / 2;
    public double Typical => (this.High + this.Low + this.Close) / 3;
    public double Weighted => (this.High + this.Low + this.Close + this.Close) / 4;

    public override double this[PriceType priceType] => priceType switch
    {
        PriceType.Open => this.Open,
        PriceType.High => this.High,
        PriceType.Low => this.Low,
        PriceType.Close or PriceType.Last => this.Close,
        PriceType.Volume => this.Volume,
        PriceType.Ticks => this.Ticks,
        PriceType.OpenInterest => this.OpenInterest,
        PriceType.QuoteAssetVolume => this.QuoteAssetVolume,
        PriceType.FundingRate => this.FundingRate,
        PriceType.Median => this.Median,
        PriceType.Typical => this.Typical,
        PriceType.Weighted => this.Weighted,
        PriceType.Delta => this.VolumeAnalysisData?.Total?.Delta ?? double.NaN,
        _ => double.NaN
    };
}
