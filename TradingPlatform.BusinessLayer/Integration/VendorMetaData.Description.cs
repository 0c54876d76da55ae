namespace TradingPlatform.BusinessLayer.Integration;

public partial class VendorMetaData
{
    /// <summary>What the vendor offers, shown beside its connections (a localization key or text).</summary>
    public string VendorDescription { get; set; }
}
