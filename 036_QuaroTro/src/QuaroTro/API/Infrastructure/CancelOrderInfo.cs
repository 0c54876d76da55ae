/*
 * Identifies one order to cancel by its id, together with the market info kept by the base class;
 * both are given at construction.
 */
namespace QuaroTro.API.Infrastructure;

internal class CancelOrderInfo : OrderInfoBase
{
    private string orderId_Field;

    public string OrderId
    {
        get
        {
            return orderId_Field;
        }
        set
        {
            orderId_Field = value;
        }
    }

    public CancelOrderInfo(MarketInfo info, string orderId)
        : base(info)
    {
        OrderId = orderId;
    }
}
