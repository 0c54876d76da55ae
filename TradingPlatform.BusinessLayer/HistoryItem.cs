using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>Base of the history items; TicksRight defaults to TicksLeft for items of one moment.</summary>
[ProtoContract]
[ProtoInclude(100, typeof(HistoryItemBar))]
[ProtoInclude(101, typeof(HistoryItemLast))]
[ProtoInclude(102, typeof(HistoryItemTick))]
public abstract partial class HistoryItem : IHistoryItem
{
    private long ticksRight = -1;

    [ProtoMember(1)]
    public long TicksLeft { get; set; }

    [ProtoMember(2)]
    public long TicksRight
    {
        get => this.ticksRight < 0 ? this.TicksLeft : this.ticksRight;
        set => this.ticksRight = value;
    }

    public DateTime TimeLeft => new(this.TicksLeft, DateTimeKind.Utc);
    public DateTime TimeRight => new(this.TicksRight, DateTimeKind.Utc);

    public abstract double this[PriceType priceType] { get; }

    public override string ToString() => $"{this.TimeLeft:O} {this[PriceType.Close]}";
}
