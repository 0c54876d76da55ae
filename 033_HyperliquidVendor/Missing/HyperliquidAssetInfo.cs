namespace HyperliquidVendor;

/// <summary>
/// A token of the exchange (spot token or the perpetuals' coin), listed as an asset.
/// </summary>
internal class HyperliquidAssetInfo
{
    public string AssetId { get; set; }
    public string Name { get; set; }
}
