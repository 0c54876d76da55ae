using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

public partial class Asset
{
    /// <summary>How many decimals an amount of this asset shows (two, like most currencies, unless set).</summary>
    public int Precision { get; set; } = 2;

    /// <summary>An amount of this asset as text, with the asset's decimals.</summary>
    public string FormatPrice(double value) => value.Format(this.Precision);
}
