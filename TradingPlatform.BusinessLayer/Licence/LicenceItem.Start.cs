namespace TradingPlatform.BusinessLayer.Licence;

public partial class LicenceItem
{
    /// <summary>When the rule starts to hold (its end is <see cref="ExpirationDate"/>).</summary>
    public DateTime StartDate { get; set; }
}
