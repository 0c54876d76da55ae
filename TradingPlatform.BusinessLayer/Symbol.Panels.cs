using System.Globalization;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

/// <summary>Price and value texts the panels show.</summary>
public partial class Symbol
{
    /// <summary>A price with all the decimals it carries (an average of fills may go past the tick), at least the symbol's precision.</summary>
    public string FormatPriceWithMaxPrecision(double price)
    {
        if (double.IsNaN(price))
            return string.Empty;
        string text = price.FormatPriceWithMaxPrecision();
        int decimals = text.Contains('.') ? text.Length - text.IndexOf('.') - 1 : 0;
        return decimals >= this.Precision ? text : this.FormatPrice(price);
    }

    /// <summary>The value of a quantity (in lots) at a price, in the quoting currency: price × quantity × lot size (the side does not change it).</summary>
    public double CalculateValue(Side side, double price, double quantity) => price * quantity * this.LotSize;
}

public partial class Symbol
{
    /// <summary>How the symbol's quantity is counted (the vendor's MessageSymbol.QuotingType).</summary>
    public SymbolQuotingType QuotingType { get; internal set; }
}
