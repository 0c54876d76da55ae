using System.Globalization;
using System.Xml.Linq;

namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageSymbol
{
    /// <summary>
    /// The symbol's definition as XML (the element names are the member names; HistoricalSymbol.FromXElement reads Id,
    /// Name, Description and SymbolType back).
    /// </summary>
    public XElement ToXElement() => new(nameof(MessageSymbol),
        new XElement(nameof(this.Id), this.Id ?? string.Empty),
        new XElement(nameof(this.Name), this.Name ?? string.Empty),
        new XElement(nameof(this.Description), this.Description ?? string.Empty),
        new XElement(nameof(this.SymbolType), (int)this.SymbolType),
        new XElement(nameof(this.ExchangeId), this.ExchangeId ?? string.Empty),
        new XElement(nameof(this.ProductAssetId), this.ProductAssetId ?? string.Empty),
        new XElement(nameof(this.QuotingCurrencyAssetID), this.QuotingCurrencyAssetID ?? string.Empty),
        new XElement(nameof(this.QuotingType), (int)this.QuotingType),
        new XElement(nameof(this.TickSize), this.TickSize.ToString(CultureInfo.InvariantCulture)),
        new XElement(nameof(this.LotSize), this.LotSize.ToString(CultureInfo.InvariantCulture)),
        new XElement(nameof(this.LotStep), this.LotStep.ToString(CultureInfo.InvariantCulture)),
        new XElement(nameof(this.MinLot), this.MinLot.ToString(CultureInfo.InvariantCulture)),
        new XElement(nameof(this.MaxLot), this.MaxLot.ToString(CultureInfo.InvariantCulture)));
}
