namespace TradingPlatform.BusinessLayer;

public partial interface IOrder
{
    /// <summary>The order's attached take-profit orders (none for kinds of order that carry none).</summary>
    IList<SlTpHolder> TakeProfitItems => Array.Empty<SlTpHolder>();

    /// <summary>The order's attached stop-loss orders (none for kinds of order that carry none).</summary>
    IList<SlTpHolder> StopLossItems => Array.Empty<SlTpHolder>();
}
