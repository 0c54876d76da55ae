using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>One state of an order in its history.</summary>
[ProtoContract]
public partial class MessageOrderHistory : MessageOpenOrder
{
    public MessageOrderHistory()
    { }

    public MessageOrderHistory(string symbolId)
        : base(symbolId)
    { }

    public MessageOrderHistory(MessageOpenOrder order)
        : base(order)
    { }
}
