using System.Xml.Linq;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.BusinessLayer;

/// <summary>What finds a symbol or an account again (in another session, after a reconnection): its connection and id.</summary>
public class BusinessObjectInfo : IXElementSerialization
{
    public string ConnectionId { get; set; }
    public string Id { get; set; }

    public XElement ToXElement() => new(nameof(BusinessObjectInfo),
        new XElement(nameof(this.ConnectionId), this.ConnectionId ?? string.Empty),
        new XElement(nameof(this.Id), this.Id ?? string.Empty));

    public void FromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        if (element == null)
            return;
        this.ConnectionId = NullIfEmpty(element.Element(nameof(this.ConnectionId))?.Value);
        this.Id = NullIfEmpty(element.Element(nameof(this.Id))?.Value);
    }

    private static string NullIfEmpty(string text) => string.IsNullOrEmpty(text) ? null : text;

    public override string ToString() => $"{this.ConnectionId}|{this.Id}";
}
