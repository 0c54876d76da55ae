using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>A trade of the market (time and sales).</summary>
[ProtoContract]
public partial class Last : MessageQuote
{
    [ProtoMember(1)]
    public double Price { get; set; }
    [ProtoMember(2)]
    public double Size { get; set; }
    [ProtoMember(3)]
    public AggressorFlag AggressorFlag { get; set; }
    [ProtoMember(4)]
    public string TradeId { get; set; }

    public Last()
    { }

    public Last(string symbol, double price, double volume, DateTime time)
        : base(symbol, time)
    {
        this.Price = price;
        this.Size = volume;
    }
}
