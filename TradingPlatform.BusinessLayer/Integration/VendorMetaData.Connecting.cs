namespace TradingPlatform.BusinessLayer.Integration;

public partial class VendorMetaData
{
    /// <summary>How many of this vendor's connections may be connecting at one time (0: no limit).</summary>
    public int SimultaneousConnectingProcessLimit { get; set; }
}
