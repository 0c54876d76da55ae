using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>The day's statistics of a symbol (open, high, low, last, volume...); NaN where the vendor gives none.</summary>
[ProtoContract]
public partial class DayBar : MessageQuote
{
    [ProtoMember(1)] public double Open { get; set; } = double.NaN;
    [ProtoMember(2)] public double High { get; set; } = double.NaN;
    [ProtoMember(3)] public double Low { get; set; } = double.NaN;
    [ProtoMember(4)] public double PreviousClose { get; set; } = double.NaN;
    [ProtoMember(5)] public double Last { get; set; } = double.NaN;
    [ProtoMember(6)] public double LastSize { get; set; } = double.NaN;
    [ProtoMember(7)] public double Bid { get; set; } = double.NaN;
    [ProtoMember(8)] public double BidSize { get; set; } = double.NaN;
    [ProtoMember(9)] public double Ask { get; set; } = double.NaN;
    [ProtoMember(10)] public double AskSize { get; set; } = double.NaN;
    [ProtoMember(11)] public double Volume { get; set; } = double.NaN;
    [ProtoMember(12)] public long Trades { get; set; }
    [ProtoMember(13)] public double OpenInterest { get; set; } = double.NaN;
    [ProtoMember(14)] public double Change { get; set; } = double.NaN;
    [ProtoMember(15)] public double ChangePercentage { get; set; } = double.NaN;
    [ProtoMember(16)] public long Ticks { get; set; }

    public DayBar()
    { }

    public DayBar(string symbol, DateTime time)
        : base(symbol, time)
    { }
}
