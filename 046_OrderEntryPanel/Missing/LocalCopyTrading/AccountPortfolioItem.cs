using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace LocalCopyTradingPanel.BusinessLayer.Portfolio;

/// <summary>
/// One symbol of an account's portfolio as the portfolio algorithm sees it, built from the orders it was shown (order
/// history states and existing positions as filled orders): the net position (filled quantities, buys positive, sells
/// negative) and the working orders' remaining quantities by order behaviour and side. Each order counts in its
/// latest state. Cloned for a snapshot the event threads can't change.
/// </summary>
internal class AccountPortfolioItem : ICloneable
{
    private readonly ICopyTradingContext context;
    private readonly Dictionary<string, IOrder> orders;
    private readonly object locker = new();

    public AccountPortfolioItem(ICopyTradingContext context)
    {
        this.context = context;
        this.orders = new Dictionary<string, IOrder>();
    }

    /// <summary>Net filled quantity: buys minus sells.</summary>
    public double PositionQuantity
    {
        get
        {
            lock (this.locker)
                return this.orders.Values.Sum(o => Sign(o.Side) * o.FilledQuantity);
        }
    }

    public void ProcessOrder(IOrder order)
    {
        if (order?.Id == null)
            return;

        lock (this.locker)
            this.orders[order.Id] = order;
    }

    /// <summary>Remaining quantity of the working (opened or partly filled) orders of this behaviour and side.</summary>
    public double GetOrderQuantity(OrderTypeBehavior behavior, Side side)
    {
        lock (this.locker)
        {
            return this.orders.Values
                .Where(o => o.Status is OrderStatus.Opened or OrderStatus.PartiallyFilled)
                .Where(o => o.Side == side && o.OrderType?.Behavior == behavior)
                .Sum(o => o.TotalQuantity - o.FilledQuantity);
        }
    }

    public object Clone()
    {
        var clone = new AccountPortfolioItem(this.context);
        lock (this.locker)
        {
            foreach (var (id, order) in this.orders)
                clone.orders[id] = order;
        }
        return clone;
    }

    private static int Sign(Side side) => side == Side.Sell ? -1 : 1;
}
