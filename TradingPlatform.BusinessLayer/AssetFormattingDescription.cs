namespace TradingPlatform.BusinessLayer;

/// <summary>An amount of an asset: the number with two decimals, followed by the asset's id when asked for.</summary>
public partial class AssetFormattingDescription : FormattingDescription
{
    public AssetFormattingDescription(string assetId, double value, bool showAssetId)
    {
        this.AssetId = assetId;
        this.Value = value;
        this.ShowAssetId = showAssetId;
    }

    public string AssetId { get; }
    public double Value { get; }
    public bool ShowAssetId { get; }

    public override string Format(object value)
    {
        var amount = value is double d ? d : this.Value;
        var text = amount.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture);
        return this.ShowAssetId && !string.IsNullOrEmpty(this.AssetId) ? $"{text} {this.AssetId}" : text;
    }
}
