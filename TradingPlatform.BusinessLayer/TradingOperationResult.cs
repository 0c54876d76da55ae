namespace TradingPlatform.BusinessLayer;

/// <summary>The answer to a trading request: accepted (with the order's id) or refused (with the reason).</summary>
public partial class TradingOperationResult
{
    public long RequestId { get; set; }
    public TradingOperationResultStatus Status { get; set; }
    public string Message { get; set; }
    public string OrderId { get; set; }

    public static TradingOperationResult CreateSuccess(long requestId, string orderId = null)
        => new() { RequestId = requestId, Status = TradingOperationResultStatus.Success, OrderId = orderId };

    public static TradingOperationResult CreateError(long requestId, string message)
        => new() { RequestId = requestId, Status = TradingOperationResultStatus.Failure, Message = message };

    public override string ToString() => $"{this.Status} {this.OrderId} {this.Message}".Trim();
}
