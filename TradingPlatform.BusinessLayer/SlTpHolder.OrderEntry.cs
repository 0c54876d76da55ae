using System.Globalization;

namespace TradingPlatform.BusinessLayer;

public partial class SlTpHolder
{
    /// <summary>The bracket's share of the order's quantity in percent (NaN: the bracket gives an absolute quantity or none).</summary>
    public double QuantityPercentage { get; set; } = double.NaN;

    /// <summary>A stop-loss at that price.</summary>
    public static SlTpHolder CreateSL(double price) => CreateSL(price, PriceMeasurement.Absolute);

    /// <summary>The bracket as the order entry's button shows it: a price in the symbol's format, or an offset in ticks.</summary>
    public string Format(Symbol symbol)
    {
        if (double.IsNaN(this.Price))
            return string.Empty;
        if (this.PriceMeasurement == PriceMeasurement.Absolute)
            return symbol != null ? symbol.FormatPrice(this.Price) : this.Price.ToString(CultureInfo.InvariantCulture);
        return this.Price.ToString("0.##", CultureInfo.InvariantCulture) + " ticks";
    }
}
