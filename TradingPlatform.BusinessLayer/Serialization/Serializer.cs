using System.Xml.Linq;

namespace TradingPlatform.BusinessLayer.Serialization;

/// <summary>Saves objects as XML files and restores them.</summary>
public static class Serializer
{
    public const string ROOT = "Items";

    /// <summary>Writes the objects to the file; true once it is written (a failed write throws).</summary>
    public static bool SerializeXML(string path, IEnumerable<IXElementSerialization> items)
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
        return true;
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

    /// <summary>
    /// Restores the objects of a file with the given factory; the version the file was saved by (its root's "version"
    /// attribute) is read into <paramref name="version"/>, which keeps its value where the file names none.
    /// </summary>
    public static List<IXElementSerialization> DeserializeXML(string path, ref double version, Func<XElement, IXElementSerialization> factory)
    {
        if (File.Exists(path) && double.TryParse(XDocument.Load(path).Root?.Attribute("version")?.Value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var saved))
            version = saved;
        return DeserializeXML(path, new DeserializationInfo(factory));
    }

    /// <summary>Restores the objects of a file with the given factory and gives the program version the file was saved by (null where it names none).</summary>
    public static List<IXElementSerialization> DeserializeXML(string path, out Version version, Func<XElement, IXElementSerialization> factory)
    {
        version = null;
        if (File.Exists(path) && Version.TryParse(XDocument.Load(path).Root?.Attribute("version")?.Value, out var saved))
            version = saved;
        return DeserializeXML(path, new DeserializationInfo(factory) { Version = version });
    }

    /// <summary>Restores the objects of an XML stream with the given factory and gives the program version it was saved by (null where it names none).</summary>
    public static List<IXElementSerialization> DeserializeXML(Stream stream, out Version version, Func<XElement, IXElementSerialization> factory)
    {
        var root = XDocument.Load(stream).Root;
        version = Version.TryParse(root?.Attribute("version")?.Value, out var saved) ? saved : null;
        var info = new DeserializationInfo(factory) { Version = version };
        var result = new List<IXElementSerialization>();
        foreach (var node in root?.Elements() ?? Enumerable.Empty<XElement>())
        {
            var item = DeserializeNode(node, info);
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
