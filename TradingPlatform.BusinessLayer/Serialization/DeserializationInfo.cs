using System.Xml.Linq;

namespace TradingPlatform.BusinessLayer.Serialization;

/// <summary>How nested objects are made while restoring from XML: the factory that creates an object for an element.</summary>
public class DeserializationInfo
{
    public Func<XElement, IXElementSerialization> Factory { get; }

    /// <summary>The program version the XML was saved by (null where unknown).</summary>
    public Version Version { get; set; }

    public DeserializationInfo(Func<XElement, IXElementSerialization> factory = null)
    {
        this.Factory = factory ?? SettingItem.DesserrializationFabric;
    }
}
