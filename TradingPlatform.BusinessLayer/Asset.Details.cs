namespace TradingPlatform.BusinessLayer;

public partial class Asset
{
    /// <summary>An amount of this asset with its name (as FormatPriceWithCurrency).</summary>
    public string FormatWithCurrency(double value) => this.FormatPriceWithCurrency(value);
}
