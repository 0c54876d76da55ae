/*
 * Holds the values for amending an existing order. The constructor sets only the order id and
 * passes the market info to the base class, so price, trigger price, size and size percent all
 * start null until a caller sets them.
 */
namespace QuaroTro.API.Infrastructure;

internal class AmendOrderInfo : OrderInfoBase
{
    private string orderId_Field;

    private double? price_Field;

    private double? triggerPrice_Field;

    private double? size_Field;

    private double? sizePercent_Field;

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

    public double? Price
    {
        get
        {
            return price_Field;
        }
        set
        {
            price_Field = value;
        }
    }

    public double? TriggerPrice
    {
        get
        {
            return triggerPrice_Field;
        }
        set
        {
            triggerPrice_Field = value;
        }
    }

    public double? Size
    {
        get
        {
            return size_Field;
        }
        set
        {
            size_Field = value;
        }
    }

    /// <summary>
    /// SizePercent can be set only from within this assembly, while the other amend values have
    /// public setters.
    /// </summary>
    public double? SizePercent
    {
        get
        {
            return sizePercent_Field;
        }
        internal set
        {
            sizePercent_Field = value;
        }
    }

    public AmendOrderInfo(MarketInfo info, string orderId)
        : base(info)
    {
        OrderId = orderId;
    }
}
