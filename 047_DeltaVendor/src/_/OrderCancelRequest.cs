namespace 냶;

/// <summary>
/// Immutable pair of symbol and order Id.
/// </summary>
internal class OrderCancelRequest
{
    private readonly 냶냙 symbol;
    private readonly string orderId;
    public 냶냙 Symbol => symbol;
    public string OrderId => orderId;
    public OrderCancelRequest(냶냙 symbol, string orderId)
    {
        this.symbol = symbol;
        this.orderId = orderId;
    }
}
