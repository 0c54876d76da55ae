using System.Xml.Linq;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>An account message saved as XML (an emulator's saved accounts): its protobuf form as base64 text.</summary>
public partial class MessageAccount
{
    public XElement ToXElement()
    {
        using var stream = new MemoryStream();
        ProtoBuf.Serializer.Serialize(stream, this);
        return new XElement(nameof(MessageAccount), Convert.ToBase64String(stream.ToArray()));
    }

    public void FromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        if (string.IsNullOrEmpty(element?.Value))
            return;

        using var stream = new MemoryStream(Convert.FromBase64String(element.Value));
        ProtoBuf.Serializer.Merge(stream, this);
    }
}
