/*
 * Base for strategies that are themselves orders and receive a stream of events. HandleUpdate
 * watches one property for completion and sends every other event to the subclass's
 * TryApplyUpdate, which reports which order, if any, changed. Populate is called once with the
 * strategy's definition, and the shared PopulateOrder helper copies prefixed parameter values into
 * an order. GetActiveOrders starts from the strategy itself so subclasses can append their
 * sub-orders.
 */
using BellaVio.API.Contracts;
namespace 낭;

using 낒;
using BellaVio.API;
using System;
using System.Collections.Generic;
using static a.v;

internal abstract class OrderStrategy : StrategyOrder, IDisposable {
    private bool isDone;
    /// <summary>
    /// Read by the tracker after each event to drop finished strategies; only HandleUpdate sets it.
    /// </summary>
    internal bool IsDone {
        get => isDone;
        private set => isDone = value;
    }

    internal virtual bool
        HandleUpdate(StrategyEvent naut,
           out StrategyOrder os)
    {
        os = null;

        // This property marks completion: IsDone becomes true only when the value parses to
        // exactly 100, and false for any other or unparseable value; such an event is never
        // reported as a change.
        if (naut.PropertyId == 낒넊()) {
            IsDone = naut.Value.ToString().ToNullableDouble() == 100D;
        } else {
            return TryApplyUpdate(naut, out os);
        }

        return false;
    }

    internal abstract void
        Populate(낭낓 update);

    /// <summary>
    /// Returns a new list on each call, so callers and overrides may add to it.
    /// </summary>
    internal virtual IList<StrategyOrder>
        GetActiveOrders()
    {
        var orders = new List<StrategyOrder>();

        if (IsActive) {
            orders.Add(this);
        }

        return orders;
    }

    protected abstract bool
        TryApplyUpdate(StrategyEvent update,
           out StrategyOrder order);

    public virtual void
        Dispose() { }

    protected static void
        PopulateOrder(낭낓 update,
            string orderType,
            StrategyOrder order)
    {
        // An id that is already set is kept; only a null one takes the update's StrategyId.
        if (!(order.StrategyId.HasValue)) {
            order.StrategyId = update.StrategyId;
        }

        // Parameters is a flat array read in groups of three starting at index 0, 3, 6 and so on,
        // with the name at i and its value at i + 1.
        for (var i = 0; i < update.Parameters.Length; i += 3) {
            // A name equal to orderType alone sets the order's Kind, unless the value equals 낒냃();
            // a value that does not parse falls back to 낭넄.날냦.
            if (update.Parameters[i] == orderType &&
                update.Parameters[i + 1] != 낒냃()) {
                order.Kind = update.Parameters[i + 1].ParseOrDefault<낭넄>(낭넄.날냦);
            }

            // The other fields match names built as orderType followed by a fixed suffix; enum
            // values that fail to parse become Invalid, and numbers that fail become null.
            if (update.Parameters[i] == orderType + 낒냒()) {
                order.Account = update.Parameters[i + 1];
            } else if (update.Parameters[i] == orderType + 낒넇()) {
                order.TriggerPrice = update.Parameters[i + 1].ToNullableDouble();
            } else if (update.Parameters[i] == orderType + 낒냾()) {
                order.OrderDuration = update.Parameters[i + 1].ParseOrDefault(ValratecOrderDuration.Invalid);
            } else if (update.Parameters[i] == orderType + 낒낖()) {
                order.OrderSide = update.Parameters[i + 1].ParseOrDefault(ValratecOrderSide.Invalid);
            } else if (update.Parameters[i] == orderType + 낒넃()) {
                order.OrderType = update.Parameters[i + 1].ParseOrDefault(ValratecOrderType.Invalid);
            } else if (update.Parameters[i] == orderType + 낒냔()) {
                order.Price = update.Parameters[i + 1].ToNullableDouble();
            } else if (update.Parameters[i] == orderType + 낒냦()) {
                order.Quantity = update.Parameters[i + 1].ToNullableDouble();
            } else if (update.Parameters[i] == orderType + 낒냳()) {
                order.Symbol = update.Parameters[i + 1];
            }
        }
    }
}
