using System.Globalization;
using System.Xml.Linq;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// A row alert of a table panel: its name, whether it is on, the filter it applies, the actions it runs, how often it
/// repeats them and when it expires. It is saved as XML with the panel.
/// </summary>
public partial class AlertData : ITableCustomActionContext, IXElementSerialization
{
    public string ID { get; set; } = Guid.NewGuid().ToString();
    public string Name { get; set; }
    public bool Enabled { get; set; } = true;
    public bool FilterAlert { get; set; }
    public bool SearchAlert { get; set; }
    public bool IsColoringAlert { get; set; }
    public bool NeedConfirmTrading { get; set; }
    public List<ColumnBaseInformation> Columns { get; set; } = new();
    public List<ActionWrapper> Actions { get; set; } = new();
    /// <summary>The filter: groups of ANDed conditions, ORed with each other.</summary>
    public List<ConditionGroup> Groups { get; set; } = new();
    /// <summary>The table's values by column, as the filter editors offer them (set by the table that opens the editor).</summary>
    public System.Collections.Hashtable TableDictionary { get; set; } = new();
    public object CommandSender { get; set; }

    /// <summary>Whether the alert stops at ExpiryTime (UTC).</summary>
    public bool Expire { get; set; }
    public DateTime ExpiryTime { get; set; }

    /// <summary>Whether the actions run again while the condition holds: at most RepeatMaxCount times, every RepeatPeriodMinutes.</summary>
    public bool RepeatAlertActions { get; set; }
    public int RepeatMaxCount { get; set; }
    public int RepeatPeriodMinutes { get; set; }

    /// <summary>Marked for removal (the panel removes it when it applies its settings).</summary>
    public bool ToRemove { get; set; }

    public XElement ToXElement()
    {
        var element = new XElement(nameof(AlertData),
            new XElement(nameof(this.ID), this.ID),
            new XElement(nameof(this.Name), this.Name ?? string.Empty),
            new XElement(nameof(this.Enabled), this.Enabled),
            new XElement(nameof(this.FilterAlert), this.FilterAlert),
            new XElement(nameof(this.SearchAlert), this.SearchAlert),
            new XElement(nameof(this.IsColoringAlert), this.IsColoringAlert),
            new XElement(nameof(this.NeedConfirmTrading), this.NeedConfirmTrading),
            new XElement(nameof(this.Expire), this.Expire),
            new XElement(nameof(this.ExpiryTime), this.ExpiryTime.Ticks.ToString(CultureInfo.InvariantCulture)),
            new XElement(nameof(this.RepeatAlertActions), this.RepeatAlertActions),
            new XElement(nameof(this.RepeatMaxCount), this.RepeatMaxCount),
            new XElement(nameof(this.RepeatPeriodMinutes), this.RepeatPeriodMinutes),
            new XElement(nameof(this.Columns), this.Columns.Select(c => new XElement("Column",
                new XAttribute(nameof(c.Key), c.Key ?? string.Empty), new XAttribute(nameof(c.Type), c.Type),
                new XAttribute(nameof(c.Name), c.Name ?? string.Empty), new XAttribute(nameof(c.IsCustom), c.IsCustom)))),
            new XElement(nameof(this.Actions), this.Actions.Select(a => new XElement("Action", a.Settings.Select(s => s.ToXElement())))));
        return element;
    }

    public void FromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        if (element == null)
            return;
        if (element.Name != nameof(AlertData) && element.Element(nameof(AlertData)) is { } inner)
            element = inner;

        string Text(string name) => element.Element(name)?.Value;
        bool Flag(string name, bool fallback) => bool.TryParse(Text(name), out bool v) ? v : fallback;
        int Number(string name, int fallback) => int.TryParse(Text(name), NumberStyles.Integer, CultureInfo.InvariantCulture, out int v) ? v : fallback;

        this.ID = Text(nameof(this.ID)) ?? this.ID;
        this.Name = Text(nameof(this.Name)) ?? this.Name;
        this.Enabled = Flag(nameof(this.Enabled), this.Enabled);
        this.FilterAlert = Flag(nameof(this.FilterAlert), this.FilterAlert);
        this.SearchAlert = Flag(nameof(this.SearchAlert), this.SearchAlert);
        this.IsColoringAlert = Flag(nameof(this.IsColoringAlert), this.IsColoringAlert);
        this.NeedConfirmTrading = Flag(nameof(this.NeedConfirmTrading), this.NeedConfirmTrading);
        this.Expire = Flag(nameof(this.Expire), this.Expire);
        if (long.TryParse(Text(nameof(this.ExpiryTime)), NumberStyles.Integer, CultureInfo.InvariantCulture, out long ticks))
            this.ExpiryTime = new DateTime(ticks, DateTimeKind.Utc);
        this.RepeatAlertActions = Flag(nameof(this.RepeatAlertActions), this.RepeatAlertActions);
        this.RepeatMaxCount = Number(nameof(this.RepeatMaxCount), this.RepeatMaxCount);
        this.RepeatPeriodMinutes = Number(nameof(this.RepeatPeriodMinutes), this.RepeatPeriodMinutes);

        if (element.Element(nameof(this.Columns)) is { } columns)
            this.Columns = columns.Elements("Column").Select(c => new ColumnBaseInformation(
                (string)c.Attribute(nameof(ColumnBaseInformation.Key)),
                Enum.TryParse<TableBaseType>((string)c.Attribute(nameof(ColumnBaseInformation.Type)), out var type) ? type : TableBaseType.String,
                (string)c.Attribute(nameof(ColumnBaseInformation.Name)),
                (bool?)c.Attribute(nameof(ColumnBaseInformation.IsCustom)) ?? false)).ToList();

        if (element.Element(nameof(this.Actions)) is { } actions)
            this.Actions = actions.Elements("Action")
                .Select(a => new ActionWrapper(a.Elements().Select(s => Serializer.DeserializeNode(s, deserializationInfo)).OfType<SettingItem>().ToList()))
                .ToList();
    }
}
