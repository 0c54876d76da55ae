/*
 * Keeps a set of sub-orders, one per orderKeys entry, under one strategy object. Populate builds
 * the sub-orders from the strategy's parameter list, using each key as the parameter-name prefix.
 * Later events are routed to a sub-order by mapping their ParentParamId back through orderKeys.
 * SubOrders and GetActiveOrders expose the sub-orders that have a status or are active, alongside
 * the strategy itself. Events that arrive before Populate find no sub-order and are ignored.
 */
using BellaVio.API.Contracts;
namespace 낭;

using a;
using BellaVio.API;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer.Utils;

internal class OcoStrategy : OrderStrategy, 낭낷 {
    /// <summary>
    /// Only sub-orders that have received a status are listed, and a fresh list is built on each
    /// read.
    /// </summary>
    public IList<StrategyOrder> SubOrders
        => subOrders.Values.Where(o => o.OrderStatus.HasValue).ToList();

    /// <summary>
    /// Keyed by the orderKeys keys and filled by Populate.
    /// </summary>
    protected readonly IDictionary<string, StrategyOrder> subOrders;
    /// <summary>
    /// Each key names a sub-order and prefixes its parameters in Populate, and each value is the
    /// ParentParamId that events for that sub-order carry; subclasses replace it in their
    /// constructors.
    /// </summary>
    protected Map<string, string> orderKeys;

    public OcoStrategy() : base()
    {
        StrategyKind = 낭넄.날냍;

        subOrders = new Dictionary<string, StrategyOrder>();
        orderKeys = new Map<string, string>() {
            { v.낒낪(), v.낒낱() },
            { v.낒냓(), v.낒냷() },
            { v.낒냌(), v.낒냊() },
            { v.낒냛(), v.낒낧() },
            { v.낒냲(), v.낒넂() },
            { v.낒냏(), v.낒널() },
            { v.낒냢(), v.낒냙() },
            { v.낒넅(), v.낒냑() },
            { v.낒나(), v.낒넍() },
        };
    }

    internal override void Populate(낭낓 update)
    {
        // Clearing first means a repeated Populate rebuilds the sub-orders rather than mixing in
        // stale ones.
        subOrders.Clear();

        // SubOrderIndex is 1-based and follows the enumeration order of orderKeys, so nine keys
        // give sub-orders indexed 1 to 9.
        var i = 1;
        foreach (var order in orderKeys) {
            subOrders[order.Key] = new StrategyOrder {
                IsOCO = true,
                StrategyKind = StrategyKind,
                IsSubOrder = true,
                SubOrderIndex = i,
            };

            i++;
        }

        foreach (var v in subOrders) {
            PopulateOrder(update, v.Key, v.Value);
        }
    }

    protected override bool
        TryApplyUpdate(StrategyEvent naut,
           out StrategyOrder order)
    {
        order = null;

        // An event whose ParentParamId is not a value in orderKeys belongs to no sub-order and is
        // ignored.
        if (!orderKeys.TryGetReverse(naut.ParentParamId, out var orderType)) {
            return false;
        }

        if (subOrders.TryGetValue(orderType, out var subOrder)) {
            if (subOrder.ApplyUpdate(naut)) {
                // A changed sub-order is reported only once it has a status other than Invalid; a
                // change while its status is still null returns false.
                if (subOrder.OrderStatus is { } status and not ValratecOrderStatus.Invalid) {
                    order = subOrder;
                }
            }
        }

        return order != null;
    }

    public override void
        Dispose()
    {
        subOrders?.Clear();
        orderKeys?.Clear();

        base.Dispose();
    }

    internal override IList<StrategyOrder>
        GetActiveOrders()
    {
        // The base list holds the strategy itself when it is active, and active sub-orders are
        // appended after it.
        var active = base.GetActiveOrders();

        foreach (var order in subOrders.Values) {
            if (order.IsActive) {
                active.Add(order);
            }
        }

        return active;
    }
}
