/*
 * Holds the parameters of one order request as mutable fields, filled either by the static factory
 * methods for each plain order type or by setting properties directly. OrderTypeKind classifies
 * the request from its stop-loss and take-profit legs and trail offset, unless a kind was fixed
 * through the constructor that takes one. IsPotentialTakeProfit and IsPotentialStopLoss combine
 * that kind with PositionId and OrderType. Both constructors start the leg lists empty, so the
 * kind can be derived before any legs are added.
 */
using System.Collections.Generic;
using BellaVio.API;

namespace BellaVio.Data.Transactions.ParameterBuilders;

internal class OrderRequestParameters
{
    private string symbolId;

    private string account;

    private ValratecOrderType? orderType;
    private double? quantity;
    private ValratecOrderSide? side;
    private ValratecOrderDuration? duration;
    private double? price;
    private double? triggerPrice;
    private double? trailOffset;
    private IList<OrderLeg> stopLoss;
    private IList<OrderLeg> takeProfit;

    /// <summary>
    /// Readonly and set only by the OrderKind constructor; when it has a value, OrderTypeKind
    /// returns it and skips all derivation.
    /// </summary>
    private readonly OrderKind? orderTypeKind;
    private int? subOrderIndex;
    private string positionId;

    public string SymbolId
    {
        get
        {
            return symbolId;
        }
        set
        {
            symbolId = value;
        }
    }

    public string? Account
    {
        get
        {
            return account;
        }
        set
        {
            account = value;
        }
    }

    public ValratecOrderType? OrderType
    {
        get
        {
            return orderType;
        }
        set
        {
            orderType = value;
        }
    }

    public double? Quantity
    {
        get
        {
            return quantity;
        }
        set
        {
            quantity = value;
        }
    }

    public ValratecOrderSide? Side
    {
        get
        {
            return side;
        }
        set
        {
            side = value;
        }
    }

    public ValratecOrderDuration? Duration
    {
        get
        {
            return duration;
        }
        set
        {
            duration = value;
        }
    }

    public double? Price
    {
        get
        {
            return price;
        }
        set
        {
            price = value;
        }
    }

    public double? TriggerPrice
    {
        get
        {
            return triggerPrice;
        }
        set
        {
            triggerPrice = value;
        }
    }

    public double? TrailOffset
    {
        get
        {
            return trailOffset;
        }
        set
        {
            trailOffset = value;
        }
    }

    public IList<OrderLeg> StopLoss
    {
        get
        {
            return stopLoss;
        }
        set
        {
            stopLoss = value;
        }
    }

    public IList<OrderLeg> TakeProfit
    {
        get
        {
            return takeProfit;
        }
        set
        {
            takeProfit = value;
        }
    }

    /// <summary>
    /// Any leg makes it Bracket, except exactly one non-trailing stop-loss plus exactly one
    /// trailing take-profit, which is Combined; for example one stop-loss and two take-profits
    /// gives Bracket. With no legs, a TrailOffset value gives TrailingStop, otherwise Simple.
    /// StopLoss and TakeProfit must be non-null here because their Count is read.
    /// </summary>
    public OrderKind? OrderTypeKind
    {
        get
        {
            if (orderTypeKind.HasValue)
            {
                return orderTypeKind;
            }

            if (StopLoss.Count > 0 || TakeProfit.Count > 0)
            {
                if (StopLoss.Count == 1 && !StopLoss[0].IsTrailing && TakeProfit.Count == 1 && TakeProfit[0].IsTrailing)
                {
                    return OrderKind.Combined;
                }

                return OrderKind.Bracket;
            }

            if (TrailOffset.HasValue && StopLoss.Count == 0 && TakeProfit.Count == 0)
            {
                return OrderKind.TrailingStop;
            }

            return OrderKind.Simple;
        }
    }

    public int? SubOrderIndex
    {
        get
        {
            return subOrderIndex;
        }
        internal set
        {
            subOrderIndex = value;
        }
    }

    /// <summary>
    /// A non-null value is the only gate that lets the IsPotential properties return true.
    /// </summary>
    public string? PositionId
    {
        get
        {
            return positionId;
        }
        internal set
        {
            positionId = value;
        }
    }

    /// <summary>
    /// True only for a request tied to a position whose kind is Simple and whose type is Limit, so
    /// any request with legs never qualifies.
    /// </summary>
    public bool IsPotentialTakeProfit
    {
        get
        {
            if (PositionId != null)
            {
                var kind = OrderTypeKind;
                if (kind == OrderKind.Simple)
                {
                    return OrderType == ValratecOrderType.Limit;
                }
            }

            return false;
        }
    }

    /// <summary>
    /// Accepts TrailingStop as well as Simple, so a trailing order from CreateTrailingStopOrder,
    /// whose type is Stop, counts as a potential stop-loss once PositionId is set.
    /// </summary>
    public bool IsPotentialStopLoss
    {
        get
        {
            if (PositionId != null)
            {
                var kind = OrderTypeKind;
                if (kind == OrderKind.Simple || kind == OrderKind.TrailingStop)
                {
                    return OrderType == ValratecOrderType.Stop;
                }
            }

            return false;
        }
    }

    /// <summary>
    /// The empty lists are created here rather than left null because OrderTypeKind reads their
    /// Count whenever no kind is fixed.
    /// </summary>
    public OrderRequestParameters(string? symbolId, string? account)
    {
        SymbolId = symbolId;
        Account = account;
        StopLoss = new List<OrderLeg>();
        TakeProfit = new List<OrderLeg>();
    }

    /// <summary>
    /// Symbol and account start null. The fixed kind is read-only, while the legs and trail offset
    /// stay settable but no longer change OrderTypeKind.
    /// </summary>
    public OrderRequestParameters(OrderKind orderTypeKind)
        : this(null, null)
    {
        this.orderTypeKind = orderTypeKind;
    }

    /// <summary>
    /// A market order carries no Price or TriggerPrice, and no legs, so its derived kind is Simple.
    /// </summary>
    internal static OrderRequestParameters CreateMarketOrder(string symbolId, string account,
        double quantity, ValratecOrderSide side, ValratecOrderDuration duration)
    {
        return new OrderRequestParameters(symbolId, account)
        {
            OrderType = ValratecOrderType.Market,
            Quantity = quantity,
            Side = side,
            Duration = duration
        };
    }

    /// <summary>
    /// Sets Price as the limit level. With PositionId set, this is the shape IsPotentialTakeProfit
    /// looks for.
    /// </summary>
    internal static OrderRequestParameters CreateLimitOrder(string symbolId, string account,
        double price, double quantity, ValratecOrderSide side, ValratecOrderDuration duration)
    {
        return new OrderRequestParameters(symbolId, account)
        {
            OrderType = ValratecOrderType.Limit,
            Quantity = quantity,
            Side = side,
            Price = price,
            Duration = duration
        };
    }

    /// <summary>
    /// Same fields as a limit order, but Price holds the stop level and the type is Stop.
    /// </summary>
    internal static OrderRequestParameters CreateStopOrder(string symbolId, string account,
        double price, double quantity, ValratecOrderSide side, ValratecOrderDuration duration)
    {
        return new OrderRequestParameters(symbolId, account)
        {
            OrderType = ValratecOrderType.Stop,
            Quantity = quantity,
            Side = side,
            Price = price,
            Duration = duration
        };
    }

    /// <summary>
    /// The only factory that sets both Price and TriggerPrice, with type StopLimit.
    /// </summary>
    internal static OrderRequestParameters CreateStopLimitOrder(string symbolId, string account, double price, double triggerPrice,
        double quantity, ValratecOrderSide side, ValratecOrderDuration duration)
    {
        return new OrderRequestParameters(symbolId, account)
        {
            OrderType = ValratecOrderType.StopLimit,
            Quantity = quantity,
            Side = side,
            Price = price,
            TriggerPrice = triggerPrice,
            Duration = duration
        };
    }

    /// <summary>
    /// Uses type Stop with TrailOffset and no Price. Because there are no legs, OrderTypeKind
    /// derives TrailingStop rather than Simple.
    /// </summary>
    internal static OrderRequestParameters CreateTrailingStopOrder(string symbolId, string account,
        double trailOffset, double quantity, ValratecOrderSide side, ValratecOrderDuration duration)
    {
        return new OrderRequestParameters(symbolId, account)
        {
            OrderType = ValratecOrderType.Stop,
            TrailOffset = trailOffset,
            Quantity = quantity,
            Side = side,
            Duration = duration
        };
    }
}
