namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>What a vendor part tells the core about itself: its name, the connections it offers and their settings.</summary>
public partial class VendorMetaData
{
    public string VendorName { get; set; }
    public Func<IList<ConnectionInfo>> GetDefaultConnections { get; set; }
    public Func<IList<SettingItem>> GetConnectionParameters { get; set; }
}
