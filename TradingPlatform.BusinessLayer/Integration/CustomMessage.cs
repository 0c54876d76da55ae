using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A message of a vendor's or a part's own kind; MessageId tells the kinds apart.</summary>
[ProtoContract]
public abstract partial class CustomMessage : Message
{
    public abstract int MessageId { get; }
}
