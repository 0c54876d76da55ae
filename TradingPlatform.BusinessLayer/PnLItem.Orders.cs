namespace TradingPlatform.BusinessLayer;

public partial class PnLItem
{
    /// <summary>The amount in its asset's precision, with the asset's name when <paramref name="showUnit"/>.</summary>
    public string FormatValue(bool showUnit = true)
        => this.Asset != null ? this.Asset.FormatPriceWithCurrency(this.Value, showUnit) : new AssetFormattingDescription(this.AssetID, this.Value, showUnit).Format(this.Value);

    public string Format(bool showUnit = true) => this.FormatValue(showUnit);

    /// <summary>The percent value ("1.25 %"), empty where there is none.</summary>
    public string FormatPercent() => double.IsNaN(this.ValuePercent) ? string.Empty : $"{this.ValuePercent:0.##} %";
}
