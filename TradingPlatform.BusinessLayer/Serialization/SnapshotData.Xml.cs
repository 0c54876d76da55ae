using System.Xml.Linq;
using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Serialization;

/// <summary>
/// A snapshot saved to and restored from an XML file (a saved backtest's "snapshot.xml"): the element holds the
/// snapshot's protobuf form (its symbols, accounts, orders, positions and trades) as base64 text.
/// </summary>
public partial class SnapshotData : IXElementSerialization
{
    private const string XML_NAME = nameof(SnapshotData);

    public XElement ToXElement()
    {
        using var stream = new MemoryStream();
        ProtoBuf.Serializer.Serialize(stream, this);
        return new XElement(XML_NAME, Convert.ToBase64String(stream.ToArray()));
    }

    public void FromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        if (string.IsNullOrEmpty(element?.Value))
            return;

        using var stream = new MemoryStream(Convert.FromBase64String(element.Value));
        var restored = ProtoBuf.Serializer.Deserialize<SnapshotData>(stream);
        this.SymbolMessages = restored.SymbolMessages;
        this.AccountMessages = restored.AccountMessages;
        this.OrderMessages = restored.OrderMessages;
        this.PositionMessages = restored.PositionMessages;
        this.TradeMessages = restored.TradeMessages;
        this.CryptoAccounts = restored.CryptoAccounts;
        this.AssetBalances = restored.AssetBalances;
    }
}
