/*
 * Identifies an order by symbol and id, both fixed at construction, and carries optional new limit
 * price, size, post-only flag and stop price; each stays null until assigned, so null marks a
 * value the caller left unset.
 */
namespace 냶;
internal class OrderModifyRequest
{
    private readonly string orderId;
    private readonly IDeltaSymbol symbol;
    private double? limitPrice;
    private double? size;
    private bool? isPostOnly;
    private double? stopPrice;
    internal string OrderId => orderId;
    internal IDeltaSymbol Symbol => symbol;
    internal double? LimitPrice { get => limitPrice; set => limitPrice = value; }
    internal double? Size { get => size; set => size = value; }
    internal bool? IsPostOnly { get => isPostOnly; set => isPostOnly = value; }
    internal double? StopPrice { get => stopPrice; set => stopPrice = value; }
    
    public OrderModifyRequest(IDeltaSymbol symbol, string orderId)
    {
        this.orderId = orderId;
        this.symbol = symbol;
    }
}
