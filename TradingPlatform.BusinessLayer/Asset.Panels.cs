namespace TradingPlatform.BusinessLayer;

public partial class Asset
{
    /// <summary>An amount of this asset as text, with the asset's id after it when <paramref name="showAssetId"/>.</summary>
    public string FormatPriceWithCurrency(double value, bool showAssetId) => new AssetFormattingDescription(this.Id, value, showAssetId).Format(value);
}
