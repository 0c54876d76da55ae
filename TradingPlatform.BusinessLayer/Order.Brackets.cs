namespace TradingPlatform.BusinessLayer;

public partial class Order
{
    /// <summary>The take-profit orders the vendor reports with the order.</summary>
    public IList<SlTpHolder> TakeProfitItems { get; private set; } = new List<SlTpHolder>();

    /// <summary>The stop-loss orders the vendor reports with the order.</summary>
    public IList<SlTpHolder> StopLossItems { get; private set; } = new List<SlTpHolder>();
}
