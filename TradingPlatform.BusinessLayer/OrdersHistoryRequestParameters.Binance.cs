namespace TradingPlatform.BusinessLayer;

public partial class OrdersHistoryRequestParameters
{
    /// <summary>The symbols whose orders to load (all when null).</summary>
    public string[] SymbolIds { get; set; }
}
