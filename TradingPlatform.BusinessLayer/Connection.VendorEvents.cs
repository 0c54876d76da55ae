using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public partial class Connection
{
    /// <summary>The vendor's NewMessage handler: its message goes the way of every vendor message.</summary>
    private void OnVendorMessage(object sender, VendorEventArgs e) => this.OnVendorMessage(e.Message);
}
