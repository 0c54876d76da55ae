using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// What a vendor pushes to or returns to the core; also the unit that travels between the backtest console and the
/// platform. Each kind is a protobuf sub-type of this one.
/// </summary>
[ProtoContract]
[ProtoInclude(100, typeof(MessageQuote))]
[ProtoInclude(101, typeof(CustomMessage))]
[ProtoInclude(102, typeof(MessageTrade))]
[ProtoInclude(103, typeof(MessageOpenOrder))]
[ProtoInclude(104, typeof(MessageOpenPosition))]
[ProtoInclude(105, typeof(MessageSymbolInfo))]
[ProtoInclude(106, typeof(MessageAccount))]
[ProtoInclude(107, typeof(MessageDealTicket))]
[ProtoInclude(108, typeof(MessageRule))]
[ProtoInclude(109, typeof(MessageAccountOperation))]
[ProtoInclude(110, typeof(MessageCloseOrder))]
[ProtoInclude(111, typeof(MessageClosePosition))]
public abstract partial class Message
{
}
