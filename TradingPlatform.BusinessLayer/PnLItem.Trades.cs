namespace TradingPlatform.BusinessLayer;

public partial class PnLItem
{
    /// <summary>The amount as text, followed by its asset where <paramref name="showAssetId"/> is set.</summary>
    public string Format(bool showAssetId) => new AssetFormattingDescription(this.AssetID, this.Value, showAssetId).Format(this.Value);
}
