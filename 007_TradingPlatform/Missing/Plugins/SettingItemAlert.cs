using System.Xml.Linq;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>A setting whose value is a table panel's row alert (AlertData); saved as the alert's XML.</summary>
public class SettingItemAlert : SettingItem
{
    public SettingItemAlert()
    { }

    public SettingItemAlert(string name, AlertData value, int sortIndex = 0)
        : base(name, value, sortIndex)
    { }

    public override SettingItemType Type => SettingItemType.Alert;

    protected override bool IsValueTypeValid(object value) => value is null or AlertData;

    protected override XElement ValueToXElement()
        => new(TradingPlatform.BusinessLayer.Serialization.Constants.Value, (this.Value as AlertData)?.ToXElement());

    protected override void ValueFromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        var data = element.Element(nameof(AlertData));
        if (data == null)
            return;
        var alert = new AlertData();
        alert.FromXElement(data, deserializationInfo);
        this.Value = alert;
    }
}
