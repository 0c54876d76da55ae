namespace TradingPlatform.BusinessLayer;

public partial class AssetFormattingDescription
{
    /// <summary>
    /// An amount shown with its asset (022's futures maintenance amount); <paramref name="allowFormatDefaultValue"/>
    /// says a zero amount is shown as a number too.
    /// </summary>
    public AssetFormattingDescription(string assetId, double value, bool showAssetId = true, bool allowFormatDefaultValue = false)
        : this(assetId, value, showAssetId)
    {
        this.AllowFormatDefaultValue = allowFormatDefaultValue;
    }

    /// <summary>Whether a zero amount is shown as a number.</summary>
    public bool AllowFormatDefaultValue { get; init; }
}
