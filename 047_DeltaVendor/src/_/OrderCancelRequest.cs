/*
 * Holds the symbol and order id, set once in the constructor and read-only after that; neither is
 * checked for null.
 */
namespace 냶;

internal class OrderCancelRequest
{
    private readonly IDeltaSymbol symbol;
    private readonly string orderId;
    public IDeltaSymbol Symbol => symbol;
    public string OrderId => orderId;
    public OrderCancelRequest(IDeltaSymbol symbol, string orderId)
    {
        this.symbol = symbol;
        this.orderId = orderId;
    }
}
