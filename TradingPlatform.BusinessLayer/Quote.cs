using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>Best bid and ask of a symbol.</summary>
[ProtoContract]
public partial class Quote : MessageQuote
{
    [ProtoMember(1)]
    public double Bid { get; set; }
    [ProtoMember(2)]
    public double BidSize { get; set; }
    [ProtoMember(3)]
    public double Ask { get; set; }
    [ProtoMember(4)]
    public double AskSize { get; set; }

    public Quote()
    { }

    public Quote(string symbol, double bid, double bidSize, double ask, double askSize, DateTime time)
        : base(symbol, time)
    {
        this.Bid = bid;
        this.BidSize = bidSize;
        this.Ask = ask;
        this.AskSize = askSize;
    }
}
