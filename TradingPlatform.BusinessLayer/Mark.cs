using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>A mark (reference) price of a symbol.</summary>
[ProtoContract]
public partial class Mark : MessageQuote
{
    [ProtoMember(1)]
    public double Price { get; set; }
    [ProtoMember(2)]
    public double Size { get; set; }

    public Mark()
    { }

    public Mark(string symbolId, DateTime time, double price, double size = double.NaN)
        : base(symbolId, time)
    {
        this.Price = price;
        this.Size = size;
    }
}
