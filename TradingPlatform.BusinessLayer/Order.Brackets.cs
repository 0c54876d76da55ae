namespace TradingPlatform.BusinessLayer;

public partial class Order
{
    /// <summary>The take-profit orders the vendor reports with the order.</summary>
    public SlTpHolder[] TakeProfitItems { get; private set; } = Array.Empty<SlTpHolder>();

    /// <summary>The stop-loss orders the vendor reports with the order.</summary>
    public SlTpHolder[] StopLossItems { get; private set; } = Array.Empty<SlTpHolder>();
}
