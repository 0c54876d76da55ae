namespace TradingPlatform.BusinessLayer.Licence;

public partial class LicenceItem
{
    /// <summary>The last day of the licence (the control center's licence tiles' name for the expiration date).</summary>
    public DateTime EndDate { get => this.ExpirationDate; set => this.ExpirationDate = value; }
}
