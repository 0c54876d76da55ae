using System.Xml.Linq;
using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Serialization;

/// <summary>
/// A snapshot saved to and restored from an XML file (a saved backtest's "snapshot.xml"): the element holds the
/// snapshot's protobuf form (its symbols, accounts, orders, positions and trades) as base64 text, and an attribute its day
/// bars (the prices an emulator starts its quotes from) in the same form.
/// </summary>
public partial class SnapshotData : IXElementSerialization
{
    private const string XML_NAME = nameof(SnapshotData);

    public XElement ToXElement()
    {
        using var stream = new MemoryStream();
        ProtoBuf.Serializer.Serialize(stream, this);
        var element = new XElement(XML_NAME, Convert.ToBase64String(stream.ToArray()));
        if (this.DayBars is { Count: > 0 })
        {
            using var dayBars = new MemoryStream();
            ProtoBuf.Serializer.Serialize(dayBars, this.DayBars);
            element.SetAttributeValue(nameof(this.DayBars), Convert.ToBase64String(dayBars.ToArray()));
        }
        return element;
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

        var dayBars = element.Attribute(nameof(this.DayBars))?.Value;
        if (!string.IsNullOrEmpty(dayBars))
        {
            using var dayBarsStream = new MemoryStream(Convert.FromBase64String(dayBars));
            this.DayBars = ProtoBuf.Serializer.Deserialize<List<DayBar>>(dayBarsStream);
        }
    }
}
