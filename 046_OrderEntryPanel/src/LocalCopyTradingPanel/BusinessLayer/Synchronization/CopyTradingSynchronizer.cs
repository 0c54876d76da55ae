/*
 * Keeps a child trading context in step with a parent bot context. It pairs parent and child
 * orders and positions, records each pair in context.LinkedOrders, and places, modifies, cancels
 * or closes child objects to remove any differences. TrySynchronizeState runs a full pass under
 * synchronizingLocker: positions when asked, then orders and their SL/TP bracket families, then it
 * polls the queued OCO link requests until none remain. OnParentOrderAdded and OnCurrentOrderAdded
 * pair newly added orders in realtime through maps keyed by order signature, and OnOrderRemoved
 * drops links. Three lock objects guard separate state: the sync pass, the OCO request queue and
 * the realtime maps.
 */
using JetBrains.Annotations;
using LocalCopyTradingPanel.BusinessLayer.Algorithms;
using LocalCopyTradingPanel.BusinessLayer.Logging;
using LocalCopyTradingPanel.Misc;
using LocalCopyTradingPanel.Misc.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using static LocalCopyTradingPanel.Misc.Extensions.ArrayExtensions;

namespace LocalCopyTradingPanel.BusinessLayer.Synchronization;

internal class CopyTradingSynchronizer
{
    /// <summary>
    /// Context of the parent bot. Its BotName tags every request sent from here, and its
    /// OrderStates decide whether a leftover child order may be cancelled.
    /// </summary>
    private readonly ICopyTradingBotContext parentContext;
    /// <summary>
    /// Child side: linked-order store, symbol mapping, quantity mode, connection and account that
    /// child objects must belong to.
    /// </summary>
    private readonly ICopyTradingDependencyContext context;
    /// <summary>
    /// Used to place or update a child copy of a parent order or position; SynchronizeOrder returns
    /// the resulting child order id through its out parameter.
    /// </summary>
    private readonly RequestCopyTradingAlgorithm algorithm;
    /// <summary>
    /// Serialises TrySynchronizeState and InvokeSynchronously so a sync pass and an outside action
    /// never run at the same time.
    /// </summary>
    private readonly object synchronizingLocker;

    /// <summary>
    /// Pending SL/TP pairs of child order ids that still need a LinkOCORequestParameters request.
    /// Items are added by SynchronizeOcoGroup and removed by LinkOco, both under ocoRequestsLocker.
    /// </summary>
    private readonly List<OcoRequest> ocoRequests;
    private readonly object ocoRequestsLocker;

    /// <summary>
    /// Realtime pairing maps keyed by order signature. Each map holds orders on one side that are
    /// still waiting for a partner from the other side.
    /// </summary>
    private readonly IDictionary<OrderKey, RealtimeOrdersMap> realtimeSyncMapsCache;
    /// <summary>
    /// Ids already seen by the realtime handlers, so a repeated add event for the same order is
    /// ignored. Only ClearRelations empties it, not ClearRealtimeSyncMapCache.
    /// </summary>
    private readonly HashSet<string> handledOrdersCache;
    private readonly object realtimeSyncMapCacheLocker;

    /// <summary>
    /// Ids of child orders reported as removed. LinkOco reads it to drop an OCO request whose
    /// orders will never appear, then takes the matched ids back out.
    /// </summary>
    private readonly HashSet<string> removedOrdersCache;

    private ILocalCopyLogger Logger => context?.ParentContext?.Logger;
    /// <summary>
    /// True while any OCO request is queued; TrySynchronizeState keeps polling LinkOco until this
    /// turns false.
    /// </summary>
    private bool IsLinkOcoRequired
    {
        get
        {
            lock (ocoRequestsLocker)
            {
                return ocoRequests.Any();
            }
        }
    }

    public CopyTradingSynchronizer(
        ICopyTradingBotContext parentContext,
        ICopyTradingDependencyContext context,
        RequestCopyTradingAlgorithm algorithm)
    {
        this.parentContext = parentContext;
        this.context = context;
        this.algorithm = algorithm;
        this.synchronizingLocker = new object();

        this.ocoRequests = new List<OcoRequest>();
        this.ocoRequestsLocker = new object();

        this.realtimeSyncMapsCache = new Dictionary<OrderKey, RealtimeOrdersMap>();
        this.handledOrdersCache = new HashSet<string>();
        this.realtimeSyncMapCacheLocker = new object();

        this.removedOrdersCache = new HashSet<string>();
    }

    /// <summary>
    /// Forgets every realtime pairing map and every handled id, so later add events are paired
    /// again from scratch. Links already stored in LinkedOrders are not touched.
    /// </summary>
    public void ClearRelations()
    {
        lock (realtimeSyncMapCacheLocker)
        {
            realtimeSyncMapsCache.Clear();
            handledOrdersCache.Clear();
        }
    }

    /// <summary>
    /// Stores a one-to-one link between a parent and a child order id. An existing link that uses
    /// either id with a different partner is removed first with a forced unlink. An exact existing
    /// pair is left as is. Empty ids do nothing, and callerName only labels the log lines.
    /// </summary>
    public void LinkOrders(string parentOrderId, string childOrderId, [CallerMemberName] string callerName = null)
    {
        if (string.IsNullOrEmpty(parentOrderId) || string.IsNullOrEmpty(childOrderId))
        {
            return;
        }

        if (context.LinkedOrders.TryGetDirect(parentOrderId, out var mappedKid))
        {
            if (mappedKid == childOrderId)
            {
                DebugLog($"Orders already linked ({parentOrderId}, {childOrderId})", nameof(LinkOrders));
                return;
            }
            DebugLog($"Existing mapping detected: {parentOrderId} with {mappedKid}. It will be replaced", callerName);
            context.LinkedOrders.Unlink(parentOrderId, mappedKid, true);
        }
        if (context.LinkedOrders.TryGetReverse(childOrderId, out var mappedParent))
        {
            if (mappedParent == parentOrderId)
            {
                DebugLog($"Orders already linked ({parentOrderId}, {childOrderId})", nameof(LinkOrders));
                return;
            }
            DebugLog($"Existing mapping detected: {mappedParent} with {childOrderId}. It will be replaced", callerName);
            context.LinkedOrders.Unlink(mappedParent, childOrderId, true);
        }

        // After both removals neither id should still be mapped; if one is, the link is skipped
        // instead of creating a second mapping.
        if (context.LinkedOrders.ContainsDirect(parentOrderId) || context.LinkedOrders.ContainsReverse(childOrderId))
        {
            DebugLog($"Impossible case: {parentOrderId} or {childOrderId} already mapped", callerName);
            return;
        }

        context.LinkedOrders.Link(parentOrderId, childOrderId);
    }

    /// <summary>
    /// Thin guard over LinkedOrders.Unlink. Forced by default; the removal handler passes false.
    /// </summary>
    public void UnlinkOrders(string parentOrderId, string childOrderId, bool isForced = true)
    {
        if (string.IsNullOrEmpty(parentOrderId) || string.IsNullOrEmpty(childOrderId))
        {
            return;
        }

        context.LinkedOrders.Unlink(parentOrderId, childOrderId, isForced);
    }

    /// <summary>
    /// Looks the id up first as a parent (direct) and then as a child (reverse), so the result is
    /// the partner on the other side whichever role the id has.
    /// </summary>
    public bool TryGetLinkedOrderId(string orderId, out string result)
    {
        result = null;

        if (string.IsNullOrEmpty(orderId))
        {
            return false;
        }

        return context.LinkedOrders.TryGetDirect(orderId, out result) || context.LinkedOrders.TryGetReverse(orderId, out result);
    }

    /// <summary>
    /// Realtime handler for a parent order. Market orders are ignored. Otherwise the order is
    /// either queued in the map for its key or paired with the oldest queued child order that has
    /// the same key.
    /// </summary>
    public void OnParentOrderAdded(IOrder order)
    {
        try
        {
            if (order.OrderType == null || order.OrderType.Behavior == OrderTypeBehavior.Market)
            {
                return;
            }

            // The lock covers the check of the handled set and the map update together, so a
            // parent event and a child event for the same key cannot interleave.
            lock (realtimeSyncMapCacheLocker)
            {
                if (!handledOrdersCache.Add(order.Id))
                {
                    return;
                }

                // The parent key uses the child-side symbol id when a mapping exists, so that
                // parent and child orders on mapped symbols produce equal keys.
                var mappedParentSymbolId = order.Symbol.Id;
                if (context.SymbolsMapper.TryGetMappedSymbol(order.Symbol.ComplexId, out var mappedSymbol))
                {
                    mappedParentSymbolId = mappedSymbol.Id;
                }

                var key = order.GetKey(mappedParentSymbolId);
                DebugLog($"{key}, Parent order = {order}", nameof(OnParentOrderAdded));
                // No map for this key yet: create one stamped with the current UTC time, which
                // ClearRealtimeSyncMapCache later uses for expiry, and wait for a partner.
                if (!realtimeSyncMapsCache.TryGetValue(key, out var realtimeSyncMap))
                {
                    var creationTime = Core.Instance.TimeUtils.DateTimeUtcNow;
                    DebugLog($"Add realtime orders map: {creationTime:O}, Parent order = {order}", nameof(OnParentOrderAdded));

                    realtimeSyncMap = new RealtimeOrdersMap(creationTime);
                    realtimeSyncMap.ParentOrders.Add(order);
                    realtimeSyncMapsCache.Add(key, realtimeSyncMap);
                    return;
                }

                // The map exists but holds only parent orders, so this parent is queued behind
                // them.
                if (!realtimeSyncMap.CurrentOrders.Any())
                {
                    realtimeSyncMap.ParentOrders.Add(order);
                    DebugLog($"Unexpected case: there is no current orders at the moment. Parent orders: {string.Join(", ", realtimeSyncMap.ParentOrders.Select(o => o.Id))}", nameof(OnParentOrderAdded));
                    return;
                }

                // Only the oldest waiting child is compared. If it differs in price or quantity,
                // the method returns and leaves the map unchanged.
                var firstCurrentOrder = realtimeSyncMap.CurrentOrders[0];
                DebugLog($"Check whether realtime orders the same: {order} and {firstCurrentOrder}", nameof(OnParentOrderAdded));
                if (!IsSameOrders(order, firstCurrentOrder))
                {
                    return;
                }

                // The matched child leaves the queue before linking, and the map is dropped once
                // both queues are empty, so later orders with this key start a fresh map.
                realtimeSyncMap.CurrentOrders.RemoveAt(0);
                DebugLog($"Link orders: {order} and {firstCurrentOrder}", nameof(OnParentOrderAdded));
                LinkOrders(order.Id, firstCurrentOrder.Id, nameof(OnParentOrderAdded));
                if (realtimeSyncMap.IsEmpty)
                {
                    realtimeSyncMapsCache.Remove(key);
                }
            }
        }
        catch (Exception exception)
        {
            DebugLog(exception.GetMessageRecursive(), nameof(OnParentOrderAdded));
        }
    }

    /// <summary>
    /// Mirror of OnParentOrderAdded for child orders. The key is built from the order's own symbol,
    /// and a match is checked against the oldest queued parent.
    /// </summary>
    public void OnCurrentOrderAdded(IOrder order)
    {
        try
        {
            if (order.OrderType == null || order.OrderType.Behavior == OrderTypeBehavior.Market)
            {
                return;
            }

            lock (realtimeSyncMapCacheLocker)
            {
                if (!handledOrdersCache.Add(order.Id))
                {
                    return;
                }

                var key = order.GetKey();
                DebugLog($"{key}, Current order = {order}", nameof(OnCurrentOrderAdded));
                if (!realtimeSyncMapsCache.TryGetValue(key, out var realtimeSyncMap))
                {
                    var creationTime = Core.Instance.TimeUtils.DateTimeUtcNow;
                    DebugLog($"Add realtime orders map: {creationTime:O}, Current order = {order}", nameof(OnCurrentOrderAdded));

                    realtimeSyncMap = new RealtimeOrdersMap(creationTime);
                    realtimeSyncMap.CurrentOrders.Add(order);
                    realtimeSyncMapsCache.Add(key, realtimeSyncMap);
                    return;
                }

                if (!realtimeSyncMap.ParentOrders.Any())
                {
                    realtimeSyncMap.CurrentOrders.Add(order);
                    DebugLog($"Unexpected case: there is no parent orders at the moment. Current orders: {string.Join(", ", realtimeSyncMap.CurrentOrders.Select(o => o.Id))}", nameof(OnCurrentOrderAdded));
                    return;
                }

                var firstParentOrder = realtimeSyncMap.ParentOrders[0];
                DebugLog($"Check whether realtime orders the same: {firstParentOrder} and {order}", nameof(OnCurrentOrderAdded));
                if (!IsSameOrders(firstParentOrder, order))
                {
                    return;
                }

                realtimeSyncMap.ParentOrders.RemoveAt(0);
                DebugLog($"Link orders: {firstParentOrder} and {order}", nameof(OnCurrentOrderAdded));
                LinkOrders(firstParentOrder.Id, order.Id, nameof(OnCurrentOrderAdded));
                if (realtimeSyncMap.IsEmpty)
                {
                    realtimeSyncMapsCache.Remove(key);
                }
            }
        }
        catch (Exception exception)
        {
            DebugLog(exception.GetMessageRecursive(), nameof(OnCurrentOrderAdded));
        }
    }

    /// <summary>
    /// Drops the link of a removed order without forcing it. A removed child id is also remembered
    /// before the lookup, even when it has no link, so that pending OCO requests naming it can be
    /// abandoned.
    /// </summary>
    public void OnOrderRemoved(IOrder order, bool isParentOrder)
    {
        if (isParentOrder)
        {
            if (!TryGetLinkedOrderId(order.Id, out var kid))
            {
                return;
            }
            DebugLog($"{order} removed. Unlink orders: {order.Id} and {kid}", nameof(OnOrderRemoved));
            UnlinkOrders(order.Id, kid, false);
        }
        else
        {
            removedOrdersCache.Add(order.Id);
            if (!TryGetLinkedOrderId(order.Id, out var parent))
            {
                return;
            }
            DebugLog($"{order} removed. Unlink orders: {parent} and {order.Id}", nameof(OnOrderRemoved));
            UnlinkOrders(parent, order.Id, false);
        }
    }

    /// <summary>
    /// Drops every realtime map created one minute or more before now. Keys are collected first and
    /// removed after the loop, because a Dictionary cannot be changed while it is being enumerated.
    /// </summary>
    public void ClearRealtimeSyncMapCache()
    {
        try
        {
            var keysForDelete = new List<OrderKey>();
            var currentTime = Core.Instance.TimeUtils.DateTimeUtcNow;
            lock (realtimeSyncMapCacheLocker)
            {
                foreach (var pair in realtimeSyncMapsCache)
                {
                    var realtimeSyncMap = pair.Value;
                    if (currentTime - realtimeSyncMap.CreationTime < TimeSpan.FromMinutes(1))
                    {
                        continue;
                    }

                    keysForDelete.Add(pair.Key);
                }

                foreach (var orderKey in keysForDelete)
                {
                    realtimeSyncMapsCache.Remove(orderKey);
                }
            }
        }
        catch (Exception exception)
        {
            DebugLog(exception.GetMessageRecursive(), nameof(ClearRealtimeSyncMapCache));
        }
    }

    /// <summary>
    /// Full synchronisation pass under synchronizingLocker. The parentContext parameter selects the
    /// parent positions and orders, while the field of the same name supplies the bot name and
    /// order states. Any exception is logged and ends the pass.
    /// </summary>
    public void TrySynchronizeState(LocalCopyTradingDependency dependency, ICopyTradingBotContext parentContext, bool syncPositions = false)
    {
        lock (synchronizingLocker)
        {
            try
            {
                if (syncPositions)
                {
                    SynchronizePositions(dependency, parentContext);
                }

                SynchronizeOrders(dependency, parentContext);

                // Each poll waits 500 ms. The loop ends once every request has been linked,
                // dropped because one of its orders was removed, or found older than five seconds
                // while still incomplete.
                while (IsLinkOcoRequired)
                {
                    Task.Delay(500).Wait();
                    LinkOco();
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }
    }

    /// <summary>
    /// Pairs each parent position with a child position that has the same side and symbol. Equal
    /// pairs are left alone. A pair whose quantity differs gets a corrective market order. Leftover
    /// child positions are closed, and leftover parent positions are opened through the algorithm.
    /// </summary>
    private void SynchronizePositions(LocalCopyTradingDependency dependency, ICopyTradingBotContext parentContext)
    {
        var parentPositions = Core.Instance.Positions.Where(parentContext.IsRelatedTradingObject).ToList();
        var currentPositions = Core.Instance.Positions.Where(context.IsRelatedTradingObject).ToList();
        DebugLog($"{parentPositions.Count} parent positions and {currentPositions.Count} child positions founded", nameof(SynchronizePositions));

        var positionsDifferences = new List<PositionsDifference>();
        for (var i = 0; i < parentPositions.Count; i++)
        {
            var parentPosition = parentPositions[i];

            for (var j = 0; j < currentPositions.Count; j++)
            {
                var currentPosition = currentPositions[j];
                // Called after a match. Removing both items shifts the lists, so i-- makes the
                // outer loop look at the next parent at the same index. j-- is discarded by the
                // break that follows.
                void RemovePositions()
                {
                    currentPositions.Remove(currentPosition);
                    parentPositions.Remove(parentPosition);
                    i--;
                    j--;
                }

                DebugLog($"Compare positions: {parentPosition} and {currentPosition}", nameof(SynchronizePositions));
                if (!IsSamePositions(parentPosition, currentPosition, out var quantityDelta))
                {
                    DebugLog($"Positions are different. Quantity delta = {quantityDelta}", nameof(SynchronizePositions));

                    // A NaN delta means side or symbol differ, so scanning continues. A finite
                    // delta means the positions correspond but their quantities differ.
                    if (double.IsNaN(quantityDelta))
                    {
                        continue;
                    }

                    positionsDifferences.Add(new PositionsDifference(parentPosition, currentPosition, quantityDelta));

                    RemovePositions();
                    break;
                }
                else
                {
                    DebugLog($"Positions are the same", nameof(SynchronizePositions));
                    RemovePositions();
                    break;
                }
            }
        }

        foreach (var currentPosition in currentPositions)
        {
            DebugLog($"Close position ({currentPosition})", nameof(SynchronizePositions));
            ClosePosition(currentPosition);
        }

        foreach (var parentPosition in parentPositions)
        {
            DebugLog($"Open position ({parentPosition})", nameof(SynchronizePositions));
            algorithm.SynchronizeOrder(dependency, new PositionDecorator(parentPosition), parentPosition.Quantity, false, out _);
        }

        foreach (var positionsDifference in positionsDifferences)
        {
            DebugLog($"Try handle positions difference: {positionsDifference}", nameof(SynchronizePositions));

            var marketOrderType = positionsDifference.CurrentPosition.Connection
                ?.BusinessObjects
                ?.OrderTypes
                ?.FirstOrDefault(ot => ot.Behavior == OrderTypeBehavior.Market && ot.Usage.HasFlag(OrderTypeUsage.Order));
            if (marketOrderType == null)
            {
                Logger?.LogTrading(positionsDifference.CurrentPosition.Connection?.Name, "Can't synchronize position: market order type not found", nameof(SynchronizePositions));
                continue;
            }

            // The delta is expected child quantity minus actual child quantity. With expected 3
            // and actual 2, the delta is 1 and adds 1 on the position's own side. With expected 1
            // and actual 3, the delta is -2 and sends 2 on the opposite side.
            var request = new PlaceOrderRequestParameters
            {
                Symbol = positionsDifference.CurrentPosition.Symbol,
                Account = positionsDifference.CurrentPosition.Account,
                OrderTypeId = marketOrderType.Id,
                Side = positionsDifference.QuantityDelta > 0 ? positionsDifference.CurrentPosition.Side : positionsDifference.CurrentPosition.Side == Side.Buy ? Side.Sell : Side.Buy,
                Quantity = Math.Abs(positionsDifference.QuantityDelta),
                SendingSource = $"{nameof(CopyTradingSynchronizer)} ({this.parentContext.BotName})"
            };

            DebugLog($"Handle position difference ({request})", nameof(SynchronizePositions));

            // The request waits on the connection's Limitation, when one exists, before it is
            // sent.
            request.Symbol.Connection.Limitation?.Wait(request.Type, request.CancellationToken);
            Core.Instance.PlaceOrder(request);
        }
    }

    /// <summary>
    /// Plain orders are matched first. Bracket orders are then taken out of both leftover lists and
    /// handled as OCO families. Only after that are the remaining child orders cancelled and the
    /// remaining parent orders placed, so no bracket is cancelled or placed as a plain order.
    /// </summary>
    private void SynchronizeOrders(LocalCopyTradingDependency dependency, ICopyTradingBotContext parentContext)
    {
        MapExistingOrders(parentContext, out var ordersToPlace, out var ordersToCancel);

        var parentBrackets = ExtractBrackets(ordersToPlace);
        var childBrackets = ExtractBrackets(ordersToCancel);
        SynchronizeBrackets(dependency, parentBrackets, childBrackets);

        foreach (var orderToCancel in ordersToCancel)
        {
            // For a child order the lookup returns its linked parent. If that parent is filled or
            // partly filled, the child is kept because its fill is expected to follow.
            if (TryGetLinkedOrderId(orderToCancel.Id, out var kid) && this.parentContext.OrderStates.TryGetValue(kid, out var primaryOrderState))
            {
                if (primaryOrderState.IsFilled || primaryOrderState.IsPartialFilled)
                {
                    DebugLog($"Parent order executed, but child not yet - don't cancel it ({orderToCancel})", nameof(SynchronizeOrders));
                    continue;
                }
            }
            DebugLog($"Cancel order ({orderToCancel})", nameof(SynchronizeOrders));
            CancelOrder(orderToCancel);
        }

        foreach (var orderToPlace in ordersToPlace)
        {
            DebugLog($"Try sync order: {orderToPlace} with qty {orderToPlace.RemainingQuantity}", nameof(SynchronizeOrders));
            // Each leftover parent order is copied for its remaining quantity, and the algorithm
            // works out the child quantity.
            algorithm.SynchronizeOrder(dependency, orderToPlace, orderToPlace.RemainingQuantity, false, out _);
        }
    }

    /// <summary>
    /// Splits the non-market orders of both contexts into matched pairs, which are linked, and
    /// leftovers. Parent leftovers go out as ordersToPlace and child leftovers as ordersToCancel.
    /// Bracket orders are skipped during matching, so they always end up among the leftovers.
    /// </summary>
    private void MapExistingOrders(ICopyTradingBotContext parentContext, out List<Order> ordersToPlace, out List<Order> ordersToCancel)
    {
        ordersToPlace = new List<Order>();
        ordersToCancel = new List<Order>();

        var parentOrders = Core.Instance.Orders.Where(parentContext.IsRelatedTradingObject).Where(o => o.OrderType?.Behavior != OrderTypeBehavior.Market)
               .ToList();
        var currentOrders = Core.Instance.Orders.Where(context.IsRelatedTradingObject).Where(o => o.OrderType?.Behavior != OrderTypeBehavior.Market)
            .ToList();
        DebugLog($"{parentOrders.Count} parent orders and {currentOrders.Count} child orders founded", nameof(MapExistingOrders));

        if (!parentOrders.Any() && !currentOrders.Any())
        {
            return;
        }

        for (int i = 0; i < parentOrders.Count; i++)
        {
            var parentOrder = parentOrders[i];
            if (parentOrder.IsBracket())
            {
                DebugLog($"Bracket detected, skip it ({parentOrder})", nameof(MapExistingOrders));
                continue;
            }

            for (int j = 0; j < currentOrders.Count; j++)
            {
                var currentOrder = currentOrders[j];
                if (currentOrder.IsBracket())
                {
                    DebugLog($"Bracket detected, skip it ({currentOrder})", nameof(MapExistingOrders));
                    continue;
                }

                DebugLog($"Compare orders: {parentOrder} and {currentOrder}", nameof(MapExistingOrders));
                if (!IsSameOrders(parentOrder, currentOrder))
                {
                    DebugLog($"Orders are different", nameof(MapExistingOrders));
                    continue;
                }

                DebugLog($"Link orders: {parentOrder} and {currentOrder}", nameof(MapExistingOrders));
                LinkOrders(parentOrder.Id, currentOrder.Id, nameof(MapExistingOrders));
                currentOrders.Remove(currentOrder);
                parentOrders.Remove(parentOrder);
                // Both lists just lost their element at the current index. i-- makes the outer
                // loop revisit the same index; j-- is discarded by the break.
                i--; j--;
                break;
            }
        }

        ordersToPlace = parentOrders;
        ordersToCancel = currentOrders;
    }

    /// <summary>
    /// Groups SL/TP brackets into OCO families per position. A parent family with no child family
    /// on the same side and symbol is copied group by group. A family that differs is rebuilt with
    /// rescaled quantities. A child family left without a parent has its position closed and its
    /// brackets cancelled.
    /// </summary>
    private void SynchronizeBrackets(LocalCopyTradingDependency dependency, List<Order> parentBrackets, List<Order> currentBrackets)
    {
        // Cancels one bracket leg and drops its link. The partner found by the lookup is passed as
        // the parent id. Null legs are ignored.
        void CancelBracket(Order order)
        {
            if (order == null)
            {
                return;
            }
            CancelOrder(order);
            if (!TryGetLinkedOrderId(order.Id, out var kid))
            {
                return;
            }
            DebugLog($"Unlink orders: {kid} and {order.Id}", nameof(SynchronizeBrackets));
            UnlinkOrders(kid, order.Id, true);
        }

        var parentOcoFamilies = GetOcoFamilies(parentBrackets);
        var currentOcoFamilies = GetOcoFamilies(currentBrackets);
        DebugLog($"{parentOcoFamilies.Count} parent OCO families and {currentOcoFamilies.Count} child OCO families founded", nameof(SynchronizeBrackets));

        foreach (var parentOcoFamily in parentOcoFamilies)
        {
            var currentOcoFamily = currentOcoFamilies.FirstOrDefault(f => IsSamePositionsByPrimarySigns(parentOcoFamily.Position, f.Position));
            if (currentOcoFamily == null)
            {
                DebugLog($"Current OCO family not founded for parent family ({parentOcoFamily}). Begin synchronize OCO groups", nameof(SynchronizeBrackets));
                foreach (var parentOcoGroup in parentOcoFamily.OcoGroups)
                {
                    SynchronizeOcoGroup(dependency, parentOcoGroup, parentOcoGroup.Quantity, false);
                }
                continue;
            }

            DebugLog($"Compare OCO families: {parentOcoFamily} and {currentOcoFamily}", nameof(SynchronizeBrackets));

            // The child family is taken out of the candidates before the comparison, so each child
            // family is used by at most one parent family and the rest are treated as surplus
            // after the loop.
            currentOcoFamilies.Remove(currentOcoFamily);
            if (TryMapOcoFamilies(parentOcoFamily, currentOcoFamily))
            {
                DebugLog("OCO families are the same", nameof(SynchronizeBrackets));
                continue;
            }

            DebugLog("OCO families are different", nameof(SynchronizeBrackets));
            // The families differ, so every child leg is cancelled before the parent's groups are
            // copied again at recalculated quantities.
            foreach (var ocoGroup in currentOcoFamily.OcoGroups)
            {
                DebugLog($"Cancel SL ({ocoGroup.StopLoss})", nameof(SynchronizeBrackets));
                CancelBracket(ocoGroup.StopLoss);

                DebugLog($"Cancel TP ({ocoGroup.TakeProfit})", nameof(SynchronizeBrackets));
                CancelBracket(ocoGroup.TakeProfit);
            }

            var targetPosition = currentOcoFamily?.Position
                ?? context.Connection
                    ?.BusinessObjects
                    ?.Positions
                    ?.FirstOrDefault(p => p.Account.Equals(context.Account) && p.Symbol.Id == parentOcoFamily.Position.Symbol.Id && p.Side == parentOcoFamily.Position.Side);
            if (targetPosition == null)
            {
                continue;
            }

            // Groups are ordered by quantity, smallest first. The quantities are rescaled from the
            // parent position's size to the child position's size. A calculation that throws makes
            // this family be skipped.
            var ocoGroups = parentOcoFamily.OcoGroups.OrderBy(g => g.Quantity).ToArray();
            var parentQuantities = ocoGroups.Select(o => o.Quantity).ToArray();
            double[] quantities;
            try
            {
                DebugLog($"Calculate quantities. Origin: {parentQuantities.FormatQuantities(parentOcoFamily.Position.Symbol)}; Target position qty: {targetPosition.Quantity}", nameof(SynchronizeBrackets));
                quantities = CalculateQuantities(parentQuantities, parentOcoFamily.Position.Quantity, targetPosition.Quantity, targetPosition.Symbol);
            }
            catch (Exception exception)
            {
                DebugLog(exception.GetMessageRecursive(), nameof(SynchronizeBrackets));
                continue;
            }
            DebugLog($"Quantities calculated. Origin: {parentQuantities.FormatQuantities(targetPosition.Symbol)}. Result: {quantities.FormatQuantities(targetPosition.Symbol)}", nameof(SynchronizeBrackets));

            // Groups are placed in order until the running total reaches the child position's
            // quantity. Zero or negative shares are skipped. The quantity is already final, so the
            // algorithm is told to skip its own calculation.
            var currentQty = 0.0;
            for (var i = 0; i < quantities.Length; i++)
            {
                if (currentQty >= targetPosition.Quantity)
                {
                    DebugLog($"Position has less quantity ({targetPosition.Quantity}) than calculated OCO groups: {quantities.FormatQuantities(targetPosition.Symbol)}", nameof(SynchronizeBrackets));
                    break;
                }
                var quantity = quantities[i];
                if (quantity <= 0)
                {
                    continue;
                }
                currentQty += quantity;
                var ocoGroup = ocoGroups[i];
                SynchronizeOcoGroup(dependency, ocoGroup, quantity, true);
            }
        }

        foreach (var ocoFamily in currentOcoFamilies)
        {
            DebugLog($"OCO family shouldn't exists ({ocoFamily})", nameof(SynchronizeBrackets));
            ClosePosition(ocoFamily.Position);
            foreach (var ocoGroup in ocoFamily.OcoGroups)
            {
                DebugLog($"Cancel SL ({ocoGroup.StopLoss})", nameof(SynchronizeBrackets));
                CancelBracket(ocoGroup.StopLoss);

                DebugLog($"Cancel TP ({ocoGroup.TakeProfit})", nameof(SynchronizeBrackets));
                CancelBracket(ocoGroup.TakeProfit);
            }
        }
    }

    /// <summary>
    /// Places or updates the child copies of one SL and TP pair. When both legs return a child id,
    /// the pair is queued for OCO linking, which LinkOco carries out later because the new orders
    /// may not yet be visible in Core.Instance.Orders.
    /// </summary>
    private void SynchronizeOcoGroup(LocalCopyTradingDependency dependency, OcoGroup ocoGroup, double quantity, bool omitQuantityCalculation)
    {
        DebugLog($"Synchronize SL: {ocoGroup.StopLoss}, Quantity: {quantity}", nameof(SynchronizeOcoGroup));
        algorithm.SynchronizeOrder(dependency, ocoGroup.StopLoss, quantity, omitQuantityCalculation, out var kidStopLossOrderId);
        DebugLog($"SL synchronized. Order id = {kidStopLossOrderId}", nameof(SynchronizeOcoGroup));

        DebugLog($"Synchronize TP: {ocoGroup.TakeProfit}, Quantity: {quantity}", nameof(SynchronizeOcoGroup));
        algorithm.SynchronizeOrder(dependency, ocoGroup.TakeProfit, quantity, omitQuantityCalculation, out var kidTakeProfitOrderId);
        DebugLog($"TP synchronized. Order id = {kidTakeProfitOrderId}", nameof(SynchronizeOcoGroup));

        if (string.IsNullOrEmpty(kidStopLossOrderId) || string.IsNullOrEmpty(kidTakeProfitOrderId))
        {
            return;
        }

        lock (ocoRequestsLocker)
        {
            var currentTime = Core.Instance.TimeUtils.DateTimeUtcNow;
            DebugLog($"Add oco request: {kidStopLossOrderId} + {kidTakeProfitOrderId} at {currentTime:O}", nameof(SynchronizeOcoGroup));
            ocoRequests.Add(new OcoRequest(new List<string>() { kidStopLossOrderId, kidTakeProfitOrderId }, currentTime));
        }
    }

    /// <summary>
    /// Tries each queued request once. A request whose orders are all found on the child connection
    /// is removed and sent as a LinkOCORequestParameters custom request. An incomplete one is kept,
    /// expired after five seconds, or abandoned when a missing id was reported removed. i-- keeps
    /// the index right after each removal.
    /// </summary>
    private void LinkOco()
    {
        lock (ocoRequestsLocker)
        {
            for (int i = 0; i < ocoRequests.Count; i++)
            {
                var request = ocoRequests[i];
                DebugLog($"Try link oco orders. Request: {request}", nameof(LinkOco));

                List<IOrder> founded = new List<IOrder>();
                List<string> unfounded = new List<string>();

                foreach (var orderId in request.OrderIds)
                {
                    var order = Core.Instance.Orders.FirstOrDefault(o => o.ConnectionId == context.ConnectionId && o.Id == orderId);
                    if (order != null)
                    {
                        founded.Add(order);
                    }
                    else
                    {
                        unfounded.Add(orderId);
                    }
                }

                if (founded.Count < 2 || founded.Any(o => o == null))
                {
                    DebugLog("Can't link oco orders. Founded orders: " + string.Join(' ', founded.Select(o => o?.ToString())), nameof(LinkOco));

                    if (Core.Instance.TimeUtils.DateTimeUtcNow - request.CreationDate > TimeSpan.FromSeconds(5))
                    {
                        DebugLog("Oco request is out of date. Removing it...", nameof(LinkOco));
                        ocoRequests.Remove(request);
                        i--;
                        continue;
                    }

                    if (!unfounded.Any())
                    {
                        continue;
                    }

                    // Only missing ids that are known removals end the request. Those ids leave
                    // removedOrdersCache so they are matched once, and any legs that were found
                    // are cancelled, which leaves no lone half of the pair.
                    var intersection = unfounded.Intersect(removedOrdersCache).ToArray();
                    if (!intersection.Any())
                    {
                        continue;
                    }

                    foreach (var orderId in intersection)
                    {
                        removedOrdersCache.Remove(orderId);
                    }

                    DebugLog("Oco linking can't be done because some order(s) was removed: (" + string.Join(", ", intersection) + ")", nameof(LinkOco));
                    ocoRequests.Remove(request);
                    i--;

                    if (!founded.Any())
                    {
                        continue;
                    }

                    DebugLog("Cancel founded OCO orders: " + string.Join(", ", founded), nameof(LinkOco));
                    foreach (var founderOrder in founded.OfType<Order>())
                    {
                        CancelOrder(founderOrder);
                    }
                    continue;
                }

                DebugLog($"All orders founded. Remove OcoRequest and send LinkOCORequestParameters", nameof(LinkOco));
                ocoRequests.Remove(request);
                i--;

                Core.Instance.SendCustomRequest(context.ConnectionId, new LinkOCORequestParameters() { OrdersToLink = founded });
            }
        }
    }

    /// <summary>
    /// Both quantities zero counts as equal. Otherwise the expected child quantity is derived from
    /// the parent. For example, in multiplier mode with factor 2 and lot step 0.5, a parent of 1.5
    /// expects 3, so a child of 3 gives a delta of 0 and matches. Any nonzero delta means not
    /// equal.
    /// </summary>
    private bool IsSameQuantity(IOrder parentOrder, IOrder currentOrder, out double quantityDelta)
    {
        quantityDelta = 0;

        if (parentOrder.TotalQuantity == 0 && currentOrder.TotalQuantity == 0)
        {
            return true;
        }

        var parentRequestParameters = new PlaceOrderRequestParameters(parentOrder);
        var currentQuantity = CalculateQuantity(parentRequestParameters, currentOrder.Symbol, currentOrder.Account);
        quantityDelta = currentQuantity - currentOrder.TotalQuantity;
        return quantityDelta == 0;
    }

    /// <summary>
    /// In Multiplier mode the child quantity is the origin quantity times QuantityMultiplier,
    /// passed through RoundToIncrement with the symbol's LotStep. Every other mode defers to the
    /// request's own CalculateQuantity for the child symbol and account.
    /// </summary>
    public double CalculateQuantity(OrderRequestParameters origin, Symbol symbol, Account account)
    {
        if (context.QuantityMode == LocalCopyTradingQuantityMode.Multiplier)
        {
            return (origin.Quantity * context.QuantityMultiplier).RoundToIncrement(symbol.LotStep);
        }
        return origin.CalculateQuantity(symbol, account);
    }

    /// <summary>
    /// Splits totalQuantity in the same proportions as parentQuantities. Each share is rounded to
    /// LotStep and raised to MinLot, and any leftover sum error is moved onto the element returned
    /// by GetMax. An all-zero input is returned as the same array. Example with LotStep 0.5 and
    /// MinLot 1: parents [1, 3] of 4 scaled to 2 give 0.5→1 and 1.5, sum 2.5; the excess 0.5 trims
    /// 1.5 to 1, giving [1, 1].
    /// </summary>
    internal static double[] CalculateQuantities(double[] parentQuantities, double parentTotalQuantity, double totalQuantity, Symbol symbol)
    {
        if (parentQuantities.All(q => q == 0))
        {
            return parentQuantities;
        }

        var quantities = new double[parentQuantities.Length];
        double qtySum = 0;
        for (var j = 0; j < parentQuantities.Length; j++)
        {
            var parentQuantity = parentQuantities[j];

            var qty = (parentQuantity / parentTotalQuantity * totalQuantity).RoundToIncrement(symbol.LotStep);
            qty = Math.Max(symbol.MinLot, qty);

            quantities[j] = qty;
            qtySum += qty;
        }

        // The result stands as it is when its sum hits the target, or when it equals the sum of
        // the parent quantities.
        if (qtySum == totalQuantity || qtySum == parentQuantities.Sum())
        {
            return quantities;
        }
        // A ref local, so the assignments below write straight into the array element.
        ref var maxQty = ref quantities.GetMax();

        if (qtySum > totalQuantity)
        {
            var delta = qtySum - totalQuantity;
            // The largest share must stay at or above MinLot after the excess is removed. If it
            // cannot, the method throws, and callers catch this to skip the family.
            var trimmedQty = (maxQty - delta).RoundToIncrement(symbol.LotStep);
            if (trimmedQty >= symbol.MinLot)
            {
                maxQty = trimmedQty;
            }
            else
            {
                throw new InvalidOperationException(
                    $"Can't calculate quantities. Parent qty: {parentQuantities.FormatQuantities(symbol)}, " +
                    $"Parent total qty: {parentTotalQuantity}, " +
                    $"Total qty: {totalQuantity}, " +
                    $"Min qty: {symbol.MinLot}, " +
                    $"Increment: {symbol.LotStep}." +
                    $"Result = {quantities}");
            }
        }
        else
        {
            // Shortfall branch: the whole missing amount is added to that one element.
            var delta = totalQuantity - qtySum;
            maxQty += delta;
        }

        return quantities;
    }

    /// <summary>
    /// Cheap match: same side, same symbol (mapped or equal Id) and same order type id. Price and
    /// quantity are not compared here.
    /// </summary>
    private bool IsSameOrdersByPrimarySigns(IOrder order1, IOrder order2)
    {
        if (order1.Side != order2.Side)
        {
            return false;
        }

        if (!IsSymbolsMapped(order1.Symbol, order2.Symbol) && order1.Symbol.Id != order2.Symbol.Id)
        {
            return false;
        }

        if (order1.OrderType.Id != order2.OrderType.Id)
        {
            return false;
        }

        return true;
    }

    /// <summary>
    /// Orders already linked to each other count as the same without further checks. Otherwise
    /// primary signs, price, trigger price, trail offset and quantity must all agree.
    /// </summary>
    private bool IsSameOrders(IOrder order1, IOrder order2)
    {
        // Two prices that are both NaN or default count as equal, so unused price fields on both
        // orders do not block a match.
        bool IsPriceEqual(double value1, double value2)
        {
            if (value1.IsNanOrDefault() && value2.IsNanOrDefault())
            {
                return true;
            }

            return value1 == value2;
        }

        if (TryGetLinkedOrderId(order1.Id, out var linkedOrderId) && order2.Id == linkedOrderId)
        {
            return true;
        }

        if (!IsSameOrdersByPrimarySigns(order1, order2))
        {
            return false;
        }

        if (!IsPriceEqual(order1.Price, order2.Price) || !IsPriceEqual(order1.TriggerPrice, order2.TriggerPrice) || !IsPriceEqual(order1.TrailOffset, order2.TrailOffset))
        {
            return false;
        }

        if (!IsSameQuantity(order1, order2, out _))
        {
            return false;
        }

        return true;
    }

    private bool IsSamePositionsByPrimarySigns(Position position1, Position position2)
    {
        if (position1.Side != position2.Side)
        {
            return false;
        }

        if (!IsSymbolsMapped(position1.Symbol, position2.Symbol) && position1.Symbol.Id != position2.Symbol.Id)
        {
            return false;
        }

        return true;
    }

    /// <summary>
    /// The delta stays NaN when side or symbol differ, and SynchronizePositions relies on that to
    /// tell "no match" from "quantity mismatch". With quantity mode Disabled, any side and symbol
    /// match counts as the same.
    /// </summary>
    private bool IsSamePositions(Position position1, Position position2, out double quantityDelta)
    {
        quantityDelta = double.NaN;

        if (!IsSamePositionsByPrimarySigns(position1, position2))
        {
            return false;
        }

        if (context.QuantityMode == LocalCopyTradingQuantityMode.Disabled)
        {
            return true;
        }

        if (!IsSameQuantity(new PositionDecorator(position1), new PositionDecorator(position2), out quantityDelta))
        {
            return false;
        }

        return true;
    }

    /// <summary>
    /// Direction matters: only symbol1's ComplexId is looked up in the mapper, and the mapped
    /// result is compared with symbol2. Callers pass the parent-side symbol first.
    /// </summary>
    private bool IsSymbolsMapped(Symbol symbol1, Symbol symbol2)
    {
        return context.SymbolsMapper.TryGetMappedSymbol(symbol1.ComplexId, out var mappedSymbol) && mappedSymbol.IsSameAs(symbol2);
    }

    /// <summary>
    /// Runs the action under the same lock as TrySynchronizeState, so it never overlaps a sync
    /// pass. A null action is ignored only after the lock is taken.
    /// </summary>
    public void InvokeSynchronously(Action action)
    {
        lock (synchronizingLocker)
        {
            if (action == null)
            {
                return;
            }

            action.Invoke();
        }
    }

    /// <summary>
    /// Moves grouped orders out of the given list, which the caller relies on, and returns them as
    /// brackets. Orders without a GroupId stay. A group of one order stays in the list as a plain
    /// order, and so does a group whose first order has no related position.
    /// </summary>
    private List<Order> ExtractBrackets(List<Order> orders)
    {
        var brackets = new List<Order>();
        var orderGroups = orders.Where(o => !string.IsNullOrEmpty(o.GroupId)).GroupBy(o => o.GroupId);
        foreach (var orderGroup in orderGroups)
        {
            var group = orderGroup.ToArray();
            if (group.Length == 1 && !string.IsNullOrEmpty(group[0].GroupId))
            {
                // Welteno specific
                DebugLog($"Welteno case: single OCO order founded ({group.FirstOrDefault()})", nameof(ExtractBrackets));
                continue;
            }

            if (!group[0].TryGetRelatedPosition(out _))
            {
                DebugLog($"Oco group without position founded (Something extremely strange). Orders: " + string.Join(' ', group.Select(o => o?.ToString())), nameof(ExtractBrackets));
                continue;
            }

            foreach (var order in group)
            {
                orders.Remove(order);
                brackets.Add(order);
            }
        }
        return brackets;
    }

    /// <summary>
    /// Builds one family per related position from groups of exactly two orders. The close type of
    /// the first order decides which leg becomes the stop loss. Groups of any other size, or with
    /// no position or close type, are skipped.
    /// </summary>
    private List<OcoFamily> GetOcoFamilies(IEnumerable<Order> brackets)
    {
        var dic = new Dictionary<Position, OcoFamily>();
        var groups = brackets.GroupBy(b => b.GroupId);
        foreach (var group in groups)
        {
            var bracketArray = group.ToArray();
            if (bracketArray.Length != 2)
            {
                DebugLog("Incorrect orders count: " + string.Join(' ', bracketArray.Select(o => o?.ToString())), nameof(GetOcoFamilies));
                continue;
            }

            var order1 = bracketArray[0];
            var order2 = bracketArray[1];

            if (!order1.TryGetRelatedPosition(out var position))
            {
                DebugLog($"Can't find related position for order ({order1})", nameof(GetOcoFamilies));
                continue;
            }

            var orderCloseType = order1.GetCloseOrderType(position);
            if (orderCloseType == null)
            {
                DebugLog($"Can't determine order's close type ({order1}) relative to position ({position})", nameof(GetOcoFamilies));
                continue;
            }

            if (!dic.TryGetValue(position, out var family))
            {
                dic.Add(position, family = new OcoFamily(position, new List<OcoGroup>()));
            }

            if (orderCloseType == CloseOrderType.StopLoss)
            {
                family.OcoGroups.Add(new OcoGroup(order1, order2));
            }
            else
            {
                family.OcoGroups.Add(new OcoGroup(order2, order1));
            }
        }

        return dic.Values.ToList();
    }

    /// <summary>
    /// Families match when they have as many groups and each child group's quantity is within one
    /// LotStep of the rescaled parent quantity. Both sides are ordered by stop-loss execution price
    /// before pairing. The legs are then linked pair by pair, and links made before a failed pair
    /// stay in place.
    /// </summary>
    private bool TryMapOcoFamilies(OcoFamily parentOcoFamily, OcoFamily currentOcoFamily)
    {
        if (parentOcoFamily.OcoGroups.Count != currentOcoFamily.OcoGroups.Count)
        {
            return false;
        }

        var parentGroups = parentOcoFamily.OcoGroups.OrderBy(g => g.StopLoss.GetExecutionPrice()).ToArray();
        var parentQuantities = parentGroups.Select(o => o.Quantity).ToArray();
        var parentTotalQuantity = parentOcoFamily.Position;
        var totalPositionQtyTarget = currentOcoFamily.Position;

        double[] targetQuantities;
        try
        {
            DebugLog($"Calculate quantities. Origin: {parentQuantities.FormatQuantities(parentTotalQuantity.Symbol)}; Target position qty: {totalPositionQtyTarget.Quantity}", nameof(TryMapOcoFamilies));
            targetQuantities = CalculateQuantities(parentQuantities, parentTotalQuantity.Quantity, totalPositionQtyTarget.Quantity, totalPositionQtyTarget.Symbol);
        }
        catch (Exception exception)
        {
            DebugLog(exception.GetMessageRecursive(), nameof(TryMapOcoFamilies));
            return false;
        }
        DebugLog($"Quantities calculated. Origin: {parentQuantities.FormatQuantities(totalPositionQtyTarget.Symbol)}. Result: {targetQuantities.FormatQuantities(totalPositionQtyTarget.Symbol)}", nameof(TryMapOcoFamilies));

        var currentGroups = currentOcoFamily.OcoGroups.OrderBy(g => g.StopLoss.GetExecutionPrice()).ToArray();
        var quantities = currentGroups.Select(o => o.Quantity).ToArray();
        DebugLog($"Compare quantities. Current: {quantities.FormatQuantities(totalPositionQtyTarget.Symbol)}. Expected: {targetQuantities.FormatQuantities(totalPositionQtyTarget.Symbol)}", nameof(TryMapOcoFamilies));

        for (int i = 0; i < targetQuantities.Length; i++)
        {
            if (Math.Abs(targetQuantities[i] - quantities[i]) >= currentOcoFamily.Position.Symbol.LotStep)
            {
                return false;
            }
        }

        for (int i = 0; i < parentGroups.Length; i++)
        {
            var parentOcoGroup = parentGroups[i];
            var currentOcoGroup = currentGroups[i];
            if (!TryLinkBrackets(parentOcoGroup.StopLoss, currentOcoGroup.StopLoss))
            {
                return false;
            }

            if (!TryLinkBrackets(parentOcoGroup.TakeProfit, currentOcoGroup.TakeProfit))
            {
                return false;
            }
        }

        return true;
    }

    /// <summary>
    /// Links a parent leg to its child leg. If their execution prices differ by more than
    /// double.Epsilon, the child is first modified to take the parent's additional parameters while
    /// keeping its own remaining quantity. The id returned by that modification is the one linked.
    /// A failed or id-less result returns false.
    /// </summary>
    private bool TryLinkBrackets(IOrder parentOrder, IOrder currentOrder)
    {
        var parentId = parentOrder.Id;
        var currentId = currentOrder.Id;

        var parentPrice = parentOrder.GetExecutionPrice();
        var qtyPrice = currentOrder.GetExecutionPrice();

        if (Math.Abs(parentPrice - qtyPrice) > double.Epsilon)
        {
            DebugLog($"Different execution price detected. {parentPrice} and {qtyPrice}", nameof(TryLinkBrackets));

            var modifyOrderRequest = new ModifyOrderRequestParameters(currentOrder) { AdditionalParameters = new ModifyOrderRequestParameters(parentOrder).AdditionalParameters, Quantity = currentOrder.RemainingQuantity };

            DebugLog($"Attempt to modify order's price...({modifyOrderRequest})", nameof(TryLinkBrackets));
            currentOrder.Symbol.Connection.Limitation?.Wait(modifyOrderRequest.Type, modifyOrderRequest.CancellationToken);
            var result = Core.Instance.ModifyOrder(modifyOrderRequest);
            if (result.Status != TradingOperationResultStatus.Success || string.IsNullOrEmpty(result.OrderId))
            {
                DebugLog($"Modify order's price failed ({result})", nameof(TryLinkBrackets));
                return false;
            }

            currentId = result.OrderId;
        }

        DebugLog($"Link orders: {parentId} and {currentId}", nameof(TryLinkBrackets));
        LinkOrders(parentId, currentId, nameof(TryLinkBrackets));
        return true;
    }

    /// <summary>
    /// Cancels the order under this bot's sending source, after waiting on the connection's
    /// Limitation when one is set.
    /// </summary>
    private void CancelOrder(Order order)
    {
        var request = new CancelOrderRequestParameters
        {
            Order = order,
            SendingSource = $"{nameof(CopyTradingSynchronizer)} ({parentContext.BotName})"
        };

        request.Order.Symbol.Connection.Limitation?.Wait(request.Type, request.CancellationToken);
        Core.Instance.CancelOrder(request);
    }

    /// <summary>
    /// Closes the full current quantity of the position, with the same sending source and
    /// limitation wait as CancelOrder.
    /// </summary>
    private void ClosePosition(Position position)
    {
        var request = new ClosePositionRequestParameters
        {
            Position = position,
            CloseQuantity = position.Quantity,
            SendingSource = $"{nameof(CopyTradingSynchronizer)} ({parentContext.BotName})"
        };
        request.Position.Symbol.Connection.Limitation?.Wait(request.Type, request.CancellationToken);
        Core.Instance.ClosePosition(request);
    }

    /// <summary>
    /// Writes through the child context's logger with the context's text as its label.
    /// CallerMemberName fills callerName when a caller omits it. Nothing is written when no logger
    /// is available.
    /// </summary>
    [UsedImplicitly]
    private void DebugLog(string message, [CallerMemberName] string callerName = null)
    {
        Logger?.DebugLog(context.ToString(), message, callerName);
    }

    private record PositionsDifference(Position ParentPosition, Position CurrentPosition, double QuantityDelta)
    {
        public override string ToString()
        {
            return $"Parent: {ParentPosition}; Current: {CurrentPosition}; Qty delta: {QuantityDelta}";
        }
    }

    /// <summary>
    /// CreationDate is the UTC time the request was queued; LinkOco uses it for the five-second
    /// expiry of incomplete requests.
    /// </summary>
    private record OcoRequest(List<string> OrderIds, DateTime CreationDate)
    {
        public override string ToString()
        {
            return $"{string.Join(", ", OrderIds)} created at {CreationDate:O}";
        }
    }

    /// <summary>
    /// Quantity is read from the stop-loss leg's RemainingQuantity once, when the record is built,
    /// and does not follow later fills.
    /// </summary>
    private record OcoGroup(Order StopLoss, Order TakeProfit)
    {
        public override string ToString()
        {
            return $"SL: {StopLoss}; TP: {TakeProfit}";
        }

        public double Quantity { get; } = StopLoss.RemainingQuantity;
    }

    private record OcoFamily(Position Position, List<OcoGroup> OcoGroups)
    {
        public override string ToString()
        {
            return $"{Position}. {OcoGroups.Count} oco groups";
        }
    }

    /// <summary>
    /// CreationTime drives the one-minute expiry. The two lists act as first-in queues of orders
    /// waiting for a partner from the other side.
    /// </summary>
    private record RealtimeOrdersMap(DateTime CreationTime)
    {
        public bool IsEmpty => ParentOrders.Count == 0 && CurrentOrders.Count == 0;
        public List<IOrder> ParentOrders { get; set; } = new List<IOrder>();
        public List<IOrder> CurrentOrders { get; set; } = new List<IOrder>();
    }
}
