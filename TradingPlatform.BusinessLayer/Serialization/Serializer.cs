using System.Xml.Linq;

namespace TradingPlatform.BusinessLayer.Serialization;

/// <summary>Saves objects as XML files and restores them.</summary>
public static class Serializer
{
    public const string ROOT = "Items";

    public static void SerializeXML(string path, IEnumerable<IXElementSerialization> items)
    {
        var root = new XElement(ROOT);
        foreach (var item in items ?? Enumerable.Empty<IXElementSerialization>())
        {
            if (item != null)
                root.Add(item.ToXElement());
        }

        var folder = Path.GetDirectoryName(path);
        if (!string.IsNullOrEmpty(folder))
            Directory.CreateDirectory(folder);
        new XDocument(root).Save(path);
    }

    public static List<IXElementSerialization> DeserializeXML(string path, DeserializationInfo deserializationInfo = null)
    {
        deserializationInfo ??= new DeserializationInfo();
        var result = new List<IXElementSerialization>();
        if (!File.Exists(path))
            return result;

        foreach (var node in XDocument.Load(path).Root?.Elements() ?? Enumerable.Empty<XElement>())
        {
            var item = DeserializeNode(node, deserializationInfo);
            if (item != null)
                result.Add(item);
        }
        return result;
    }

    /// <summary>Creates the object an element stands for (through the info's factory) and restores it.</summary>
    public static IXElementSerialization DeserializeNode(XElement node, DeserializationInfo deserializationInfo)
    {
        deserializationInfo ??= new DeserializationInfo();
        var item = deserializationInfo.Factory(node);
        item?.FromXElement(node, deserializationInfo);
        return item;
    }
}
