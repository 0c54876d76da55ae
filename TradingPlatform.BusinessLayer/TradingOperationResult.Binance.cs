namespace TradingPlatform.BusinessLayer;

public partial class TradingOperationResult
{
    /// <summary>Names the order the operation made (e.g. the replacement a failed modification left).</summary>
    public void SetOrderId(string orderId) => this.OrderId = orderId;
}
