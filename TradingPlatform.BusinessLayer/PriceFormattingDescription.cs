namespace TradingPlatform.BusinessLayer;

/// <summary>A price shown with the tick size of its symbol (or plainly while the symbol is unknown).</summary>
public class PriceFormattingDescription : FormattingDescription
{
    public PriceFormattingDescription(double price, string symbolId)
    {
        this.Price = price;
        this.SymbolId = symbolId;
    }

    public double Price { get; }

    public string SymbolId { get; }

    public override string Format(object value)
    {
        var price = value is double d ? d : this.Price;
        var symbol = Core.Instance.Symbols.FirstOrDefault(s => s.Id == this.SymbolId);
        return symbol != null ? symbol.FormatPrice(price) : price.ToString(System.Globalization.CultureInfo.InvariantCulture);
    }
}
