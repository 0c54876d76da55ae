namespace TradingPlatform.BusinessLayer;

public partial class PlaceMultiOrderOrderRequestParameters
{
    /// <summary>How the orders belong together.</summary>
    public GroupOrderType GroupOrderType { get; set; }
}
