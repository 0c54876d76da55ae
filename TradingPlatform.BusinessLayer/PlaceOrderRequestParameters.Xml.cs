using System.Globalization;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.BusinessLayer;

public partial class PlaceOrderRequestParameters : IXElementSerialization
{
    /// <summary>The request as XML: its symbol and account (by connection and id), side, type, prices, quantity and time in force.</summary>
    public XElement ToXElement()
    {
        var element = new XElement(nameof(PlaceOrderRequestParameters),
            new XElement(nameof(this.Side), this.Side.ToString()),
            new XElement(nameof(this.OrderTypeId), this.OrderTypeId),
            new XElement(nameof(this.Price), this.Price.ToString("R", CultureInfo.InvariantCulture)),
            new XElement(nameof(this.TriggerPrice), this.TriggerPrice.ToString("R", CultureInfo.InvariantCulture)),
            new XElement(nameof(this.Quantity), this.Quantity.ToString("R", CultureInfo.InvariantCulture)),
            new XElement(nameof(this.TimeInForce), this.TimeInForce.ToString()));
        if (this.Symbol != null)
            element.Add(new XElement(nameof(this.Symbol), new XAttribute("Connection", this.Symbol.ConnectionId ?? string.Empty), this.Symbol.Id));
        if (this.Account != null)
            element.Add(new XElement(nameof(this.Account), new XAttribute("Connection", this.Account.ConnectionId ?? string.Empty), this.Account.Id));
        return element;
    }

    public void FromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        if (element == null)
            return;
        if (Enum.TryParse<Side>(element.Element(nameof(this.Side))?.Value, out var side))
            this.Side = side;
        this.OrderTypeId = element.Element(nameof(this.OrderTypeId))?.Value ?? this.OrderTypeId;
        this.Price = ReadDouble(element, nameof(this.Price), this.Price);
        this.TriggerPrice = ReadDouble(element, nameof(this.TriggerPrice), this.TriggerPrice);
        this.Quantity = ReadDouble(element, nameof(this.Quantity), this.Quantity);
        if (Enum.TryParse<TimeInForce>(element.Element(nameof(this.TimeInForce))?.Value, out var timeInForce))
            this.TimeInForce = timeInForce;

        if (element.Element(nameof(this.Symbol)) is { } symbol)
            this.Symbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters { ConnectionId = NullIfEmpty((string)symbol.Attribute("Connection")), SymbolId = symbol.Value }, NullIfEmpty((string)symbol.Attribute("Connection")));
        if (element.Element(nameof(this.Account)) is { } account)
            this.Account = Core.Instance.GetAccount(new BusinessObjectInfo { ConnectionId = NullIfEmpty((string)account.Attribute("Connection")), Id = account.Value });
    }

    private static string NullIfEmpty(string text) => string.IsNullOrEmpty(text) ? null : text;

    private static double ReadDouble(XElement element, string name, double fallback)
        => double.TryParse(element.Element(name)?.Value, NumberStyles.Float, CultureInfo.InvariantCulture, out double value) ? value : fallback;
}
