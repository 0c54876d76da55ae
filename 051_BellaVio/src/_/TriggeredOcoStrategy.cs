/*
 * Adds an order of the strategy's own that sits beside the sub-orders. Populate first fills the
 * strategy's own fields from the trigger key's parameters and then builds the sub-orders. Events
 * carrying TriggerOrderUpdateKey update the strategy itself, and all others are routed to a
 * sub-order through orderKeys.
 */
using BellaVio.API.Contracts;
namespace 넌;

using a;
using BellaVio.API;

internal class TriggeredOcoStrategy : 낭.OcoStrategy {
    protected virtual string TriggerOrderPopulateKey
        => v.낒낪();
    protected virtual string TriggerOrderUpdateKey
        => v.낒낱();

    public TriggeredOcoStrategy()
    {
        StrategyKind = 낭.낭넄.날넋;

        // Replaces the keys set by the base constructor, which has already run.
        orderKeys = new() {
            { v.낭날(), v.낭남() },
            { v.낭낺(), v.낭낚() },
            { v.낭냸(), v.낭낸() },
            { v.낭낦(), v.낭낽() },
            { v.낭냵(), v.낭냚() },
            { v.낭냇(), v.낭넁() },
            { v.낭넏(), v.낭냧() },
            { v.낭냪(), v.낭냟() },
            { v.낭넑(), v.낭낵() },
        };
    }

    internal override void Populate(낭낓 update)
    {
        낭.OrderStrategy.PopulateOrder(update, TriggerOrderPopulateKey, (낭.StrategyOrder)this);
        base.Populate(update);
    }

    protected override bool
        TryApplyUpdate(StrategyEvent naut,
           out 낭.StrategyOrder order)
    {
        order = null;

        // Events for the trigger order update the strategy itself and report it when anything
        // changed.
        if (naut.ParentParamId == TriggerOrderUpdateKey) {
            if (ApplyUpdate(naut)) {
                order = this;
            }
        } else if (orderKeys.TryGetReverse(naut.ParentParamId,
                                      out var orderType)) {
            if (subOrders.TryGetValue(orderType, out var subOrder) &&
                subOrder.ApplyUpdate(naut)) {
                // Unlike the base class, a changed sub-order that has no usable status still
                // causes the strategy itself to be reported.
                if (subOrder.OrderStatus is { } status and not ValratecOrderStatus.Invalid) {
                    order = subOrder;
                } else {
                    order = this;
                }
            }
        }

        return order != null;
    }
}
