using System.Xml.Linq;

namespace TradingPlatform.BusinessLayer.Serialization;

/// <summary>An object saved as an XML element and restored from one.</summary>
public interface IXElementSerialization
{
    XElement ToXElement();
    void FromXElement(XElement element, DeserializationInfo deserializationInfo);
}
