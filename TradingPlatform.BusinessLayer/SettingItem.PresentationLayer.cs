using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// What the settings screens and saved settings need of a setting: its kind, binding (PropertyChanged of Value), its
/// place on the screen, a copy, and its XML form.
/// </summary>
public abstract partial class SettingItem : IBindableEntity, IXElementSerialization
{
    public event PropertyChangedEventHandler PropertyChanged;

    /// <summary>Raised when the setting changes beyond its value (its items, limits or look), so its editor redraws.</summary>
    public event SettingItemEventHandler Updated;

    protected SettingItem(string name, object value, int sortIndex = 0)
        : this(name, sortIndex)
    {
        this.valueBase = value;
    }

    /// <summary>The kind of the setting, which picks its editor.</summary>
    public virtual SettingItemType Type => this switch
    {
        SettingItemInteger => SettingItemType.Int,
        SettingItemDouble => SettingItemType.Double,
        SettingItemString => SettingItemType.String,
        SettingItemBoolean => SettingItemType.Boolean,
        SettingItemDateTime => SettingItemType.DateTime,
        SettingItemSelectorLocalized => SettingItemType.Selector,
        SettingItemTimeZone => SettingItemType.TimeZone,
        SettingItemSymbol => SettingItemType.Symbol,
        SettingItemAccount => SettingItemType.Account,
        SettingItemGroup => SettingItemType.Group,
        SettingItemColor => SettingItemType.Color,
        SettingItemPairColor => SettingItemType.PairColor,
        SettingItemPassword => SettingItemType.SecretText,
        _ => SettingItemType.Custom,
    };

    public string Group { get; set; }
    public SettingItemVisualGroup VisualGroup { get; set; }
    public VisibilityMode VisibilityMode { get; set; }
    public bool UseEnabilityToggler { get; set; }
    public bool IsVisualizationAllowed { get; set; } = true;
    public string HelpLink { get; set; }
    public string HelpLinkTitle { get; set; }

    protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        => this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

    /// <summary>Tells the editors that the setting changed beyond its value.</summary>
    public void OnUpdated() => this.Updated?.Invoke(this, new SettingItemEventArgs(this));

    /// <summary>False refuses a value of a kind the setting can't hold (the value is not set).</summary>
    protected virtual bool IsValueTypeValid(object value) => true;

    /// <summary>A copy of the setting (a shallow one of its value), the same kind.</summary>
    public virtual SettingItem GetCopy()
    {
        var copy = (SettingItem)this.MemberwiseClone();
        copy.PropertyChanged = null;
        copy.Updated = null;
        copy.ClearValueChanged();
        if (this.Value is List<SettingItem> inner)
            copy.Value = inner.Select(i => i?.GetCopy()).ToList();
        return copy;
    }

    private void ClearValueChanged()
    {
        var field = typeof(SettingItem).GetField(nameof(ValueChanged), BindingFlags.Instance | BindingFlags.NonPublic);
        field?.SetValue(this, null);
    }

    #region XML

    public XElement ToXElement()
    {
        var element = new XElement(Constants.SettingItem,
            new XElement(Constants.SettingItemType, this.GetType().Name),
            new XElement(Constants.Name, this.Name),
            new XElement(Constants.SortIndex, this.SortIndex.ToString(CultureInfo.InvariantCulture)));
        if (this.Text != null)
            element.Add(new XElement(Constants.Text, this.Text));

        var value = this.ValueToXElement();
        if (value != null)
            element.Add(value.Name == Constants.Value ? value : new XElement(Constants.Value, value));
        return element;
    }

    public void FromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        if (element == null)
            return;
        this.Name = element.Element(Constants.Name)?.Value ?? this.Name;
        this.Text = element.Element(Constants.Text)?.Value ?? this.Text ?? this.Name;
        if (int.TryParse(element.Element(Constants.SortIndex)?.Value, NumberStyles.Integer, CultureInfo.InvariantCulture, out int sortIndex))
            this.SortIndex = sortIndex;

        var value = element.Element(Constants.Value);
        if (value != null)
            this.ValueFromXElement(value, deserializationInfo ?? new DeserializationInfo());
    }

    /// <summary>The value's element (named Value, or wrapped in one).</summary>
    protected virtual XElement ValueToXElement()
    {
        var element = new XElement(Constants.Value);
        switch (this.Value)
        {
            case null:
                break;
            case IEnumerable<SettingItem> items:
                foreach (var item in items.Where(i => i != null))
                    element.Add(item.ToXElement());
                break;
            default:
                element.Add(SettingValueCodec.Encode(this.Value));
                break;
        }

        if (this is SettingItemSelectorLocalized selector)
            element.Add(new XElement("Items", selector.Items.Select(SettingValueCodec.Encode)));
        return element;
    }

    /// <summary>Restores the value from its element.</summary>
    protected virtual void ValueFromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        if (this is SettingItemSelectorLocalized selector && element.Element("Items") is { } itemsElement)
            selector.Items = itemsElement.Elements().Select(SettingValueCodec.Decode).OfType<SelectItem>().ToList();

        var settings = element.Elements(Constants.SettingItem).ToList();
        if (settings.Count > 0 || this.Value is IEnumerable<SettingItem>)
        {
            this.Value = settings.Select(s => Serializer.DeserializeNode(s, deserializationInfo)).OfType<SettingItem>().ToList();
            return;
        }

        var valueElement = element.Elements().FirstOrDefault(e => e.Name != "Items");
        if (valueElement != null)
            this.Value = SettingValueCodec.Decode(valueElement);
    }

    /// <summary>Creates the setting an element stands for, by its kind's name (the core's kinds and the parts').</summary>
    public static IXElementSerialization DesserrializationFabric(XElement node)
    {
        var typeName = node?.Element(Constants.SettingItemType)?.Value;
        if (string.IsNullOrEmpty(typeName))
            return null;

        var type = FindSettingType(typeName);
        return type == null ? null : (IXElementSerialization)Activator.CreateInstance(type, true);
    }

    private static readonly Dictionary<string, Type> settingTypes = new();

    private static Type FindSettingType(string name)
    {
        lock (settingTypes)
        {
            if (settingTypes.TryGetValue(name, out var known))
                return known;

            foreach (var assembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                Type[] types;
                try
                {
                    types = assembly.GetTypes();
                }
                catch (ReflectionTypeLoadException ex)
                {
                    types = ex.Types.Where(t => t != null).ToArray();
                }

                var type = types.FirstOrDefault(t => t.Name == name && !t.IsAbstract && typeof(SettingItem).IsAssignableFrom(t));
                if (type != null)
                    return settingTypes[name] = type;
            }
            return null;
        }
    }

    #endregion XML
}

/// <summary>Writes a setting's value as an element that says its type, and reads it back.</summary>
internal static class SettingValueCodec
{
    public static XElement Encode(object value)
    {
        switch (value)
        {
            case null:
                return new XElement("Null");
            case string s:
                return new XElement("String", s);
            case Color color:
                return new XElement("Color", color.ToArgb().ToString(CultureInfo.InvariantCulture));
            case DateTime dateTime:
                return new XElement("DateTime", new XAttribute("Kind", dateTime.Kind), dateTime.Ticks.ToString(CultureInfo.InvariantCulture));
            case TimeSpan timeSpan:
                return new XElement("TimeSpan", timeSpan.Ticks.ToString(CultureInfo.InvariantCulture));
            case Enum e:
                return new XElement("Enum", new XAttribute("Type", e.GetType().AssemblyQualifiedName), e.ToString());
            case SelectItem item:
                return new XElement("SelectItem", new XAttribute("Text", item.Text ?? string.Empty), Encode(item.Value));
            case TimeZone timeZone:
                return new XElement("TimeZone", new XAttribute("Type", timeZone.TimeZoneType), timeZone.Id);
            case PairColor pair:
                return new XElement("PairColor", Encode(pair.Color1), Encode(pair.Color2), Encode(pair.Text1), Encode(pair.Text2));
            case IConvertible convertible:
                return new XElement("Value", new XAttribute("Type", value.GetType().FullName), convertible.ToString(CultureInfo.InvariantCulture));
            case IXElementSerialization serializable: // a value that saves itself (a Period: 046's backtest environment)
                return new XElement("Xml", new XAttribute("Type", value.GetType().AssemblyQualifiedName), serializable.ToXElement());
            default:
                return new XElement("Text", value.ToString());
        }
    }

    public static object Decode(XElement element)
    {
        switch (element.Name.LocalName)
        {
            case "Null":
                return null;
            case "String":
            case "Text":
                return element.Value;
            case "Color":
                return Color.FromArgb(int.Parse(element.Value, CultureInfo.InvariantCulture));
            case "DateTime":
                return new DateTime(long.Parse(element.Value, CultureInfo.InvariantCulture),
                    Enum.TryParse<DateTimeKind>((string)element.Attribute("Kind"), out var kind) ? kind : DateTimeKind.Unspecified);
            case "TimeSpan":
                return TimeSpan.FromTicks(long.Parse(element.Value, CultureInfo.InvariantCulture));
            case "Enum":
                var enumType = Type.GetType((string)element.Attribute("Type"));
                return enumType == null ? element.Value : Enum.Parse(enumType, element.Value);
            case "SelectItem":
                return new SelectItem((string)element.Attribute("Text"), Decode(element.Elements().First()));
            case "TimeZone":
                return new TimeZone { TimeZoneType = Enum.Parse<TimeZoneType>((string)element.Attribute("Type")), Id = element.Value };
            case "PairColor":
                var parts = element.Elements().Select(Decode).ToArray();
                return new PairColor((Color)parts[0], (Color)parts[1], parts[2] as string, parts[3] as string);
            case "Xml" when Type.GetType((string)element.Attribute("Type")) is { } xmlType:
                var restored = (IXElementSerialization)Activator.CreateInstance(xmlType, true);
                restored.FromXElement(element.Elements().FirstOrDefault(), new DeserializationInfo());
                return restored;
            default:
                var type = Type.GetType((string)element.Attribute("Type") ?? "System.String") ?? typeof(string);
                return Convert.ChangeType(element.Value, type, CultureInfo.InvariantCulture);
        }
    }
}
