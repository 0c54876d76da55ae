namespace TradingPlatform.BusinessLayer.Licence;

/// <summary>A licence rule the user holds: its key, value and expiry.</summary>
public partial class LicenceItem
{
    public string LicenceKey { get; set; }
    public string Value { get; set; }
    public DateTime ExpirationDate { get; set; }
}
