using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>One bid/ask quote in a tick history; its price is the bid's (the ask's where there is no bid).</summary>
[ProtoContract]
public partial class HistoryItemTick : HistoryItem
{
    [ProtoMember(1)]
    public double Bid { get; set; } = double.NaN;
    [ProtoMember(2)]
    public double BidSize { get; set; }
    [ProtoMember(3)]
    public double Ask { get; set; } = double.NaN;
    [ProtoMember(4)]
    public double AskSize { get; set; }

    public override double this[PriceType priceType] => priceType switch
    {
        PriceType.Bid => this.Bid,
        PriceType.Ask => this.Ask,
        PriceType.BidSize => this.BidSize,
        PriceType.AskSize => this.AskSize,
        PriceType.Volume => this.BidSize + this.AskSize,
        PriceType.Ticks => 1,
        PriceType.BidTickDirection => (int)this.BidTickDirection,
        PriceType.AskTickDirection => (int)this.AskTickDirection,
        PriceType.Open or PriceType.High or PriceType.Low or PriceType.Close or PriceType.Last
            or PriceType.Median or PriceType.Typical or PriceType.Weighted => double.IsNaN(this.Bid) ? this.Ask : this.Bid,
        _ => double.NaN
    };
}
