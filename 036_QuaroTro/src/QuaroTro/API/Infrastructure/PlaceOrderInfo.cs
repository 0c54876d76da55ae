/*
 * Describes a new order before it is sent. Each static factory fills the set of values its order
 * type uses. Limit, market and stop orders get an absolute size, while take-profit and stop-loss
 * orders get a size percent; each type also gets the price and trigger price it needs. OrderType
 * and SizePercent have private setters, so only these factories can set them. The public
 * constructor sets the side alone and leaves the order type null.
 */
namespace QuaroTro.API.Infrastructure;

internal class PlaceOrderInfo : OrderInfoBase
{
    private double? price_Field;

    private double? triggerPrice_Field;

    private double? size_Field;

    private QuavaBexTimeInForce? timeInForce_Field;

    private QuavaBexSide? side_Field;

    private QuavaBexOrderType? orderType_Field;

    private string clientOrderId_Field;

    private double? sizePercent_Field;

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

    public QuavaBexTimeInForce? TimeInForce
    {
        get
        {
            return timeInForce_Field;
        }
        set
        {
            timeInForce_Field = value;
        }
    }

    public QuavaBexSide? Side
    {
        get
        {
            return side_Field;
        }
        set
        {
            side_Field = value;
        }
    }

    public QuavaBexOrderType? OrderType
    {
        get
        {
            return orderType_Field;
        }
        private set
        {
            orderType_Field = value;
        }
    }

    /// <summary>
    /// No factory sets ClientOrderId; it stays null unless a caller assigns it after creation.
    /// </summary>
    public string ClientOrderId
    {
        get
        {
            return clientOrderId_Field;
        }
        set
        {
            clientOrderId_Field = value;
        }
    }

    public double? SizePercent
    {
        get
        {
            return sizePercent_Field;
        }
        private set
        {
            sizePercent_Field = value;
        }
    }

    public PlaceOrderInfo(MarketInfo info, QuavaBexSide side)
        : base(info)
    {
        Side = side;
    }

    /// <summary>
    /// Limit order: size, limit price and time in force, with no trigger price.
    /// </summary>
    internal static PlaceOrderInfo CreateLimit(
        MarketInfo info,
        double size,
        double price,
        QuavaBexSide side,
        QuavaBexTimeInForce timeInForce)
    {
        return new PlaceOrderInfo(info, side) { Size = size, TimeInForce = timeInForce, Price = price, OrderType = QuavaBexOrderType.Limit };
    }

    /// <summary>
    /// Market order: only size and time in force, so Price and TriggerPrice stay null.
    /// </summary>
    internal static PlaceOrderInfo CreateMarket(
        MarketInfo info,
        double size,
        QuavaBexSide side,
        QuavaBexTimeInForce timeInForce)
    {
        return new PlaceOrderInfo(info, side) { Size = size, TimeInForce = timeInForce, OrderType = QuavaBexOrderType.Market };
    }

    /// <summary>
    /// Stop-market order: the trigger price is set and Price stays null.
    /// </summary>
    internal static PlaceOrderInfo CreateStopMarket(
        MarketInfo info,
        double size,
        double triggerPrice,
        QuavaBexSide side,
        QuavaBexTimeInForce timeInForce)
    {
        return new PlaceOrderInfo(info, side) { Size = size, TimeInForce = timeInForce, TriggerPrice = triggerPrice, OrderType = QuavaBexOrderType.StopMarket };
    }

    /// <summary>
    /// Stop-limit order: the trigger price and the limit price are both set, each from its own
    /// argument.
    /// </summary>
    internal static PlaceOrderInfo CreateStopLimit(
        MarketInfo info,
        double size,
        double triggerPrice,
        double price,
        QuavaBexSide side,
        QuavaBexTimeInForce timeInForce)
    {
        return new PlaceOrderInfo(info, side) { Size = size, TimeInForce = timeInForce, Price = price, TriggerPrice = triggerPrice, OrderType = QuavaBexOrderType.StopLimit };
    }

    /// <summary>
    /// Takes a size percent instead of an absolute size, so Size stays null; only a trigger price
    /// is set, leaving Price null.
    /// </summary>
    internal static PlaceOrderInfo CreateTakeProfit(
        MarketInfo syminfo,
        double sizePercent,
        double triggerPrice,
        QuavaBexSide side,
        QuavaBexTimeInForce timeInForce,
        bool isMakerOnly = true)
    {
        // Maker-only (the limit variant) is the default; passing false selects the market variant.
        return new PlaceOrderInfo(syminfo, side) { SizePercent = sizePercent, TimeInForce = timeInForce, TriggerPrice = triggerPrice, OrderType = (isMakerOnly ? QuavaBexOrderType.TakeProfitLimit : QuavaBexOrderType.TakeProfit) };
    }

    /// <summary>
    /// The single price argument becomes both Price and TriggerPrice, so 95.5 yields Price 95.5 and
    /// TriggerPrice 95.5. isMakerOnly defaults to true and picks StopLossLimit, while false picks
    /// StopLoss. Size stays null because a size percent is used.
    /// </summary>
    internal static PlaceOrderInfo CreateStopLoss(
        MarketInfo info,
        double sizePercent,
        double price,
        QuavaBexSide side,
        QuavaBexTimeInForce timeInForce,
        bool isMakerOnly = true)
    {
        return new PlaceOrderInfo(info, side) { SizePercent = sizePercent, TimeInForce = timeInForce, Price = price, TriggerPrice = price, OrderType = (isMakerOnly ? QuavaBexOrderType.StopLossLimit : QuavaBexOrderType.StopLoss) };
    }
}
