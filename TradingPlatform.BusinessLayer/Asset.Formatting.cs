namespace TradingPlatform.BusinessLayer;

public partial class Asset
{
    /// <summary>An amount of this asset as text: the number with two decimals and the asset's id (035's Oanda P/L).</summary>
    public string FormatPriceWithCurrency(double value) => new AssetFormattingDescription(this.Id, value, true).Format(value);
}
