/*
 * Tracks successive snapshots of each order, keyed by order id, and decides which copy operation a
 * caller must perform for each new snapshot. Update compares the incoming snapshot with the last
 * one stored for that id, appends it, and returns the operation. An id seen for the first time
 * yields a place operation. Flush drops ids whose last snapshot is cancelled, filled or refused
 * and at least a minute old. Update and Flush share one lock, and the pair-lookup helpers run
 * inside Update's lock.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.EqualityComparers;


namespace LocalCopyTradingPanel.Misc;


internal class OrderHistoryObserver : Dictionary<string, List<OrderHistory>>
{
    /// <summary>
    /// Shared by all instances; judges whether an order's editable parameters changed between two
    /// snapshots.
    /// </summary>
    private static readonly OrderHistoryEqualityComparer equalityComparer = new();

    /// <summary>
    /// Update and Flush both take this lock before touching the dictionary or its lists.
    /// </summary>
    private readonly object locker;

    public OrderHistoryObserver() : base()
    {
        locker = new object();
    }

    public RequiredOperation Update(OrderHistory orderHistory)
    {
        RequiredOperation result;

        lock (locker)
        {
            if (TryGetValue(orderHistory.Id, out var existOrdersHistory) && existOrdersHistory.Any())
            {
                try
                {
                    var lastOrderHistory = existOrdersHistory.Last();

                    // Arms are tried in order, so status checks win over the parameter
                    // comparisons. For example, Filled with execution price moving from 100.5 to
                    // 101 gives ModifyToAggressiveZone, and the same price gives None. A first
                    // Cancelled gives CancelOrder, and a repeated one gives None.
                    result = orderHistory.Status switch
                    {
                        OrderStatus.Filled when Math.Abs(lastOrderHistory.GetExecutionPrice() - orderHistory.GetExecutionPrice()) > double.Epsilon => RequiredOperation.ModifyToAggressiveZone,
                        OrderStatus.Filled => RequiredOperation.None,
                        OrderStatus.PartiallyFilled => RequiredOperation.None,
                        OrderStatus.Refused => RequiredOperation.CancelOrder,
                        OrderStatus.Cancelled => lastOrderHistory.Status == orderHistory.Status
                            ? RequiredOperation.None
                            : RequiredOperation.CancelOrder,
                        _ when equalityComparer.Equals(lastOrderHistory, orderHistory) => RequiredOperation.None,
                        _ when lastOrderHistory.GroupId != orderHistory.GroupId => RequiredOperation.LinkOrders,
                        _ when IsOcoQuantityAdjustedByPairedPartialFill(lastOrderHistory, orderHistory) => RequiredOperation.None,
                        _ => RequiredOperation.ModifyOrder
                    };
                }
                finally
                {
                    // Placed in finally so the snapshot is recorded even if the switch throws; the
                    // next call compares against it.
                    existOrdersHistory.Add(orderHistory);
                }

                return result;
            }

            // First snapshot for this id starts its history list.
            Add(orderHistory.Id, new() { orderHistory });

            // A non-market order that arrives already filled needs aggressive placement; anything
            // else is placed normally.
            result = orderHistory.Status == OrderStatus.Filled && orderHistory.OrderType.Behavior != OrderTypeBehavior.Market
                ? RequiredOperation.PlaceOrderAggressive
                : RequiredOperation.PlaceOrder;
        }

        return result;
    }

    public void Flush()
    {
        lock (locker)
        {
            // Platform clock, so it is comparable with LastUpdateTime.
            var now = Core.Instance.TimeUtils.DateTimeUtcNow;
            // Keys are collected first because removing entries while enumerating the dictionary
            // would break the enumeration.
            var keysToRemove = new List<string>();

            foreach (var (id, histories) in this)
            {
                if (histories == null || histories.Count == 0)
                {
                    keysToRemove.Add(id);

                    continue;
                }

                var lastHistory = histories.Last();

                if (lastHistory.Status == OrderStatus.Cancelled
                    || lastHistory.Status == OrderStatus.Filled
                    || lastHistory.Status == OrderStatus.Refused)
                {
                    // One-minute grace period: a terminal snapshot 59 seconds old is kept, and one
                    // 60 seconds old is removed.
                    if (now - lastHistory.LastUpdateTime >= TimeSpan.FromMinutes(1))
                    {
                        keysToRemove.Add(id);
                    }
                }
            }

            foreach (var key in keysToRemove)
            {
                Remove(key);
            }
        }
    }

    /// <summary>
    /// True when a grouped order's quantity shrank and another order in the same group is partially
    /// or fully filled. For example, 10 dropping to 7 while the paired order partially fills counts
    /// as an adjustment, so Update returns None rather than ModifyOrder.
    /// </summary>
    private bool IsOcoQuantityAdjustedByPairedPartialFill(OrderHistory previousOrderHistory, OrderHistory orderHistory)
        => !string.IsNullOrEmpty(orderHistory.GroupId)
           && Equals(previousOrderHistory.GroupId, orderHistory.GroupId)
           && orderHistory.TotalQuantity < previousOrderHistory.TotalQuantity
           && TryFindPairOrderHistory(orderHistory, out var pairOrderHistory)
           && pairOrderHistory.Last().Status is OrderStatus.PartiallyFilled or OrderStatus.Filled;

    /// <summary>
    /// Returns the first other id whose latest snapshot has the same group id; dictionary
    /// enumeration order decides which one when several match.
    /// </summary>
    private bool TryFindPairOrderHistory(OrderHistory orderHistory, out List<OrderHistory> pairHistory)
    {
        pairHistory = null;

        foreach (var (key, value) in this)
        {
            if (key == orderHistory.Id)
            {
                continue;
            }

            if (value is null || value.Count == 0)
            {
                continue;
            }

            if (Equals(value.Last().GroupId, orderHistory.GroupId))
            {
                pairHistory = value;

                return true;
            }
        }

        return false;
    }

    private class OrderHistoryEqualityComparer : IEqualityComparer<OrderHistory>
    {
        private static readonly ListEqualityComparer<SlTpHolder> slTpListComparer = new(EqualityComparer<SlTpHolder>.Default);

        /// <summary>
        /// Ignores status, id and fill data, so a snapshot differing only in status counts as
        /// equal.
        /// </summary>
        public bool Equals(OrderHistory x, OrderHistory y)
            => x.TotalQuantity.Equals(y.TotalQuantity)
               && x.Price.Equals(y.Price)
               && x.TriggerPrice.Equals(y.TriggerPrice)
               && x.TrailOffset.Equals(y.TrailOffset)
               && x.TimeInForce.Equals(y.TimeInForce)
               && x.ExpirationTime.Equals(y.ExpirationTime)
               && Equals(x.GroupId, y.GroupId)
               && EqualityComparer<string>.Default.Equals(x.AdditionalInfo, y.AdditionalInfo)
               && slTpListComparer.Equals(x.StopLossItems.ToList(), y.StopLossItems.ToList())
               && slTpListComparer.Equals(x.TakeProfitItems.ToList(), y.TakeProfitItems.ToList());

        /// <summary>
        /// Hashes the same fields that Equals compares, keeping equal snapshots on equal hashes.
        /// </summary>
        public int GetHashCode(OrderHistory orderHistory)
        {
            var hashCode = new HashCode();

            hashCode.Add(orderHistory.TotalQuantity);
            hashCode.Add(orderHistory.Price);
            hashCode.Add(orderHistory.TriggerPrice);
            hashCode.Add(orderHistory.TrailOffset);
            hashCode.Add(orderHistory.TimeInForce);
            hashCode.Add(orderHistory.ExpirationTime);
            hashCode.Add(orderHistory.GroupId);
            hashCode.Add(orderHistory.AdditionalInfo);
            hashCode.Add(slTpListComparer.GetHashCode(orderHistory.StopLossItems));
            hashCode.Add(slTpListComparer.GetHashCode(orderHistory.TakeProfitItems));

            return hashCode.ToHashCode();
        }
    }
}
