using System.Xml.Linq;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.BusinessLayer;

public partial class HistoricalSymbol : IXElementSerialization
{
    /// <summary>The folder the symbol's history is kept in.</summary>
    public string LocalStoragePath { get; private set; }

    /// <summary>An empty symbol, to be restored from its saved element.</summary>
    public HistoricalSymbol()
        : base(new MessageSymbol(), null)
    { }

    public void SetLocalStoragePath(string path) => this.LocalStoragePath = path;

    public XElement ToXElement() => new(nameof(HistoricalSymbol),
        new XElement(nameof(this.Id), this.Id ?? string.Empty),
        new XElement(nameof(this.Name), this.Name ?? string.Empty),
        new XElement(nameof(this.Description), this.Description ?? string.Empty),
        new XElement(nameof(this.SymbolType), (int)this.SymbolType),
        new XElement(nameof(this.LocalStoragePath), this.LocalStoragePath ?? string.Empty));

    public void FromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        if (element == null)
            return;
        // 046's symbol settings screen passes its wrapper's element, which holds the symbol as a MessageSymbol element
        element = element.Element(nameof(MessageSymbol)) ?? element;
        this.Id = element.Element(nameof(this.Id))?.Value;
        this.Name = element.Element(nameof(this.Name))?.Value;
        this.Description = element.Element(nameof(this.Description))?.Value;
        if (int.TryParse(element.Element(nameof(this.SymbolType))?.Value, out var type))
            this.SymbolType = (SymbolType)type;
        this.LocalStoragePath = element.Element(nameof(this.LocalStoragePath))?.Value;
    }
}
