/*
 * Keeps open strategies keyed by strategy id and feeds them batches of events. A StrategyInfoEvent
 * for an unknown id creates and populates the matching strategy. Later events for that id go to
 * its HandleUpdate, and a strategy that reports IsDone is dropped. ProcessUpdates returns the
 * orders that changed in the batch, while OperOrders and TryGetOrder look only at orders that are
 * active at the time of the call.
 */
using BellaVio.API.Contracts;
namespace 낭;

using System;
using System.Collections.Generic;
using System.Linq;

internal class StrategyTracker : IDisposable
{
    private IDictionary<string, OrderStrategy> openStrategies;
    public IDictionary<string, OrderStrategy> OpenStrategies
    {
        get => openStrategies;
        private set => openStrategies = value;
    }

    /// <summary>
    /// Rebuilt on every read from each strategy's active orders, so each use repeats the walk over
    /// all strategies.
    /// </summary>
    public IList<StrategyOrder> OperOrders
    {
        get {
            var operOrders = new List<StrategyOrder>();

            foreach (var os in OpenStrategies.Values) {
                operOrders.AddRange(os.GetActiveOrders());
            }

            return operOrders;
        }
    }

    public StrategyTracker()
    {
        OpenStrategies = new Dictionary<string, OrderStrategy>();
    }

    internal IList<StrategyOrder>
        ProcessUpdates(StrategyEvent[] updates)
    {
        // A set, so an order changed by several events in one batch is returned once.
        var changed = new HashSet<StrategyOrder>();

        // Grouping keeps each strategy's events together, in their original order within the
        // group.
        foreach (var group in updates.GroupBy(r => r.StrategyId)) {
            foreach (var update in group) {
                if (OpenStrategies.TryGetValue(update.StrategyId, out var os)) {
                    if (os.HandleUpdate(update, out var order)) {
                        changed.Add(order);
                    }

                    // Once the strategy is removed, any later event for the same id in this batch
                    // is handled as if the strategy were unknown.
                    if (os.IsDone) {
                        OpenStrategies.Remove(update.StrategyId);
                    }

                    continue;
                }

                // Only a StrategyInfoEvent can start tracking; other events for untracked ids are
                // dropped.
                if (update is not StrategyInfoEvent req_update) {
                    continue;
                }

                os = CreateStrategy(req_update);
                if (os == null) {
                    continue;
                }

                OpenStrategies[update.StrategyId] = os;
                // A newly created strategy is itself reported as changed.
                changed.Add(os);
            }
        }

        return changed.ToList();
    }

    internal bool
        TryGetOrder(string id,
           out StrategyOrder order)
    {
        // Searches active orders only, so a filled or canceled order is not found, and the first
        // match wins.
        order = OperOrders.FirstOrDefault(o => o.OrderId == id);
        return order != null;
    }

    public void
        Dispose()
    {
        foreach (var v in OpenStrategies.Values) {
            v.Dispose();
        }

        OpenStrategies.Clear();
    }

    private static OrderStrategy
        CreateStrategy(StrategyInfoEvent update)
    {
        OrderStrategy os;
        // An unknown strategy type yields null, and ProcessUpdates then skips the event.
        os = (update.StrategyInfo.StrategyType) switch {
            (낭넄.날냦) => new SingleOrderStrategy(),
            (낭넄.날냳) => new 넌.BracketStrategy(),
            (낭넄.날넋) => new 넌.TriggeredOcoStrategy(),
            (낭넄.날냍) => new OcoStrategy(),
            (낭넄.날냉) => new 넌.TrailingStopStrategy(),
            _ => null,
        };

        if (os != null) {
            // Populate runs before the strategy is stored, so its sub-orders exist for the events
            // that follow.
            os.Populate(update.StrategyInfo);
        }

        return os;
    }
}
