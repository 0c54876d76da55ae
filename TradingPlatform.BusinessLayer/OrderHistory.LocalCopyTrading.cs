namespace TradingPlatform.BusinessLayer;

public partial class OrderHistory
{
    /// <summary>The stop-losses and take-profits the order had in this state.</summary>
    public SlTpHolder[] StopLossItems => this.message.StopLossItems?.ToArray() ?? Array.Empty<SlTpHolder>();
    public SlTpHolder[] TakeProfitItems => this.message.TakeProfitItems?.ToArray() ?? Array.Empty<SlTpHolder>();
}
