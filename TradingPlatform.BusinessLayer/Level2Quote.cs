using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>One level (or one market maker's quote) of a symbol's book.</summary>
[ProtoContract]
public partial class Level2Quote : MessageQuote
{
    [ProtoMember(1)]
    public QuotePriceType PriceType { get; set; }
    [ProtoMember(2)]
    public string Id { get; set; }
    [ProtoMember(3)]
    public double Price { get; set; }
    [ProtoMember(4)]
    public double Size { get; set; }
    [ProtoMember(5)]
    public bool Closed { get; set; }

    public Level2Quote()
    { }

    public Level2Quote(QuotePriceType priceType, string symbolId, string id, double price, double size, DateTime time)
        : base(symbolId, time)
    {
        this.PriceType = priceType;
        this.Id = id;
        this.Price = price;
        this.Size = size;
    }
}
