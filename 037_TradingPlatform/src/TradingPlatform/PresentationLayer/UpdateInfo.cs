/*
 * Describes one update, including its version, date, link, type, hash, release notes and size, and
 * converts it to and from XML. Data-contract serialization reaches the version and date through
 * private string properties. ToXElement and FromXElement build and read the XML by hand, one child
 * element per value, and go through those same text properties, so both paths share the same
 * parsing rules.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer.Serialization;
using Strings = a.bt;

namespace TradingPlatform.PresentationLayer;

[DataContract(Name = "info", Namespace = "")]
public class UpdateInfo : IXElementSerialization
{
    public Version Version { get; private set; }
    public DateTime Date { get; private set; }

    [DataMember(Name = "version")]
    private string VersionText
    {
        get => Version?.ToString();
        // A null or malformed string makes the Version constructor throw, so a bad version element
        // stops the whole read.
        set => Version = new Version(value);
    }

    [DataMember(Name = "date")]
    private string DateTimeText
    {
        get => Date.ToString(Strings.냶낭());
        // Unparseable text is ignored, and Date keeps its previous value, which is
        // DateTime.MinValue on a fresh instance. Parsing uses the current culture, not the format
        // that the getter writes.
        set { if (DateTime.TryParse(value, out DateTime date)) Date = date; }
    }

    [DataMember(Name = "descriptionUrl")]
    public string DescriptionUrl { get; private set; }

    [DataMember(Name = "type")]
    public VersionType Type { get; private set; }

    [DataMember(Name = "hash")]
    public string Hash { get; private set; }

    [DataMember(Name = "releaseNotes")]
    public string ReleaseNotes { get; private set; }

    [DataMember(Name = "size")]
    public long Size { get; private set; }

    /// <summary>
    /// Returns null while no version has been set.
    /// </summary>
    public override string ToString() => VersionText;

    /// <summary>
    /// No deserialization info is passed, and FromXElement never reads it.
    /// </summary>
    public UpdateInfo(XElement xElement) => FromXElement(xElement, null);

    public XElement ToXElement()
    {
        var element = new XElement(Strings.냶넌());
        element.Add(new XElement(Strings.냶냶(), VersionText));
        element.Add(new XElement(Strings.냶냎(), DateTimeText));
        element.Add(new XElement(Strings.냶낰(), DescriptionUrl));
        // The enum is written as its integer value, which FromXElement reads back with
        // int.TryParse.
        element.Add(new XElement(Strings.넍(), (int)Type));
        element.Add(new XElement(Strings.냶낣(), Hash));
        element.Add(new XElement(Strings.냶냯(), ReleaseNotes));
        element.Add(new XElement(Strings.냶냬(), Size));
        return element;
    }

    public void FromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        // Every child is optional. A missing element leaves that property unchanged.
        if (element.Element(Strings.냶냶()) is { } versionElement) VersionText = versionElement.Value;
        if (element.Element(Strings.냶냎()) is { } dateElement) DateTimeText = dateElement.Value;
        if (element.Element(Strings.냶낰()) is { } urlElement) DescriptionUrl = urlElement.Value;
        // Non-numeric text is skipped. Any integer is cast to VersionType, even one that matches
        // no named member.
        if (element.Element(Strings.넍()) is { } typeElement && int.TryParse(typeElement.Value, out int type))
            Type = (VersionType)type;
        if (element.Element(Strings.냶낣()) is { } hashElement) Hash = hashElement.Value;
        if (element.Element(Strings.냶냯()) is { } notesElement) ReleaseNotes = notesElement.Value;
        if (element.Element(Strings.냶냬()) is { } sizeElement && long.TryParse(sizeElement.Value, out long size))
            Size = size;
    }
}
