/*
 * Stores broker orders by ID and, while buffering, holds back newly arriving non-historical orders
 * so linked orders can be gathered and merged before they are settled. StartBuffering turns
 * buffering on, after which Add routes live orders into the buffer, while TryGet and TryRemove
 * search both dictionaries and GetAll lists only settled orders. FlushBuffer groups the buffered
 * orders by their links, attaches take-profit and stop-loss legs to a main order, moves the
 * grouped orders into the settled store and turns buffering off.
 */
namespace LorneRixClient;

internal class OrderStorage : IItemStorage<BrokerOrder>
{
    private readonly System.Collections.Concurrent.ConcurrentDictionary<string, BrokerOrder> orders;
    /// <summary>
    /// Live orders received while buffering and waiting for FlushBuffer; GetAll never lists them.
    /// </summary>
    private readonly System.Collections.Concurrent.ConcurrentDictionary<string, BrokerOrder> bufferedOrders;
    private bool isBuffering;

    private bool IsBuffering
    {
        get
        {
            return isBuffering;
        }
        set
        {
            isBuffering = value;
        }
    }

    public OrderStorage()
    {
        orders = new System.Collections.Concurrent.ConcurrentDictionary<string, BrokerOrder>();
        bufferedOrders = new System.Collections.Concurrent.ConcurrentDictionary<string, BrokerOrder>();
    }

    public virtual bool TryGet(string key, out BrokerOrder order)
    {
        if (!orders.TryGetValue(key, out order) && !bufferedOrders.TryGetValue(key, out order))
        {
            return false;
        }
        return true;
    }

    public void Add(string key, BrokerOrder order)
    {
        // Historical orders bypass the buffer even while buffering. TryAdd keeps the first order
        // stored under a key, so a later Add with the same key is ignored.
        if (IsBuffering && !order.IsHistorical)
        {
            bufferedOrders.TryAdd(key, order);
            return;
        }
        orders.TryAdd(key, order);
    }

    public bool TryRemove(string key, out BrokerOrder order)
    {
        if (!orders.TryRemove(key, out order) && !bufferedOrders.TryRemove(key, out order))
        {
            return false;
        }
        return true;
    }

    public virtual System.Collections.Generic.IList<BrokerOrder> GetAll()
    {
        return System.Linq.Enumerable.ToList(orders.Values);
    }

    public void StartBuffering()
    {
        IsBuffering = true;
    }

    public System.Collections.Generic.List<BrokerOrder> FlushBuffer()
    {
        System.Collections.Generic.List<BrokerOrder> result = new System.Collections.Generic.List<BrokerOrder>();
        System.Collections.Generic.List<System.Collections.Generic.List<BrokerOrder>> groups = new System.Collections.Generic.List<System.Collections.Generic.List<BrokerOrder>>();
        System.Collections.Generic.HashSet<string> visited = new System.Collections.Generic.HashSet<string>();
        // Breadth-first walk over LinkedOrders collects each connected set of buffered orders into
        // one group; visited prevents cycles and stops an order from joining two groups.
        foreach (string key in bufferedOrders.Keys)
        {
            if (visited.Contains(key))
            {
                continue;
            }
            System.Collections.Generic.List<BrokerOrder> group = new System.Collections.Generic.List<BrokerOrder>();
            System.Collections.Generic.Queue<string> queue = new System.Collections.Generic.Queue<string>();
            queue.Enqueue(key);
            while (queue.Count > 0)
            {
                string orderId = queue.Dequeue();
                // A linked ID that is not in the buffer is marked visited but adds nothing, so
                // links to settled or unknown orders never pull those orders into the group.
                if (visited.Add(orderId) && bufferedOrders.TryGetValue(orderId, out var value))
                {
                    group.Add(value);
                    foreach (string linkedOrderId in value.LinkedOrders)
                    {
                        if (!visited.Contains(linkedOrderId))
                        {
                            queue.Enqueue(linkedOrderId);
                        }
                    }
                }
            }
            if (group.Count > 0)
            {
                groups.Add(group);
            }
        }
        foreach (System.Collections.Generic.List<BrokerOrder> group in groups)
        {
            System.Collections.Generic.IEnumerable<BrokerOrder> buyOrders = System.Linq.Enumerable.Where(group, (BrokerOrder order) => order.Side == global::TradingPlatform.BusinessLayer.Side.Buy);
            System.Collections.Generic.IEnumerable<BrokerOrder> sellOrders = System.Linq.Enumerable.Where(group, (BrokerOrder order) => order.Side == global::TradingPlatform.BusinessLayer.Side.Sell);
            if (group.Count == 0)
            {
                continue;
            }
            BrokerOrder mainOrder = System.Linq.Enumerable.First(group);
            BrokerOrder takeProfitOrder = null;
            BrokerOrder stopLossOrder = null;
            // A group with exactly one buy is read as a buy entry with sell legs, and this is
            // checked before the mirror case. Example: buy A linked to sell B of the take-profit
            // type and sell C of the stop type gives main A, TakeProfit from B's LimitPrice and
            // StopLoss from C's StopPrice. With two buys and two sells neither count is 1, so the
            // group's first order stays main and no legs are attached.
            if (System.Linq.Enumerable.Count(buyOrders) == 1)
            {
                mainOrder = System.Linq.Enumerable.First(buyOrders);
                takeProfitOrder = System.Linq.Enumerable.FirstOrDefault(sellOrders, (BrokerOrder order) => order.OrderTypeId == a.ba.납냦());
                stopLossOrder = System.Linq.Enumerable.FirstOrDefault(sellOrders, (BrokerOrder order) => order.OrderTypeId == a.ba.납냳());
            }
            else if (System.Linq.Enumerable.Count(sellOrders) == 1)
            {
                mainOrder = System.Linq.Enumerable.First(sellOrders);
                takeProfitOrder = System.Linq.Enumerable.FirstOrDefault(buyOrders, (BrokerOrder order) => order.OrderTypeId == a.ba.납냦());
                stopLossOrder = System.Linq.Enumerable.FirstOrDefault(buyOrders, (BrokerOrder order) => order.OrderTypeId == a.ba.납냳());
            }
            // Take-profit and stop-loss are only attached when both are found; with just one, that
            // order is settled without being attached.
            if (takeProfitOrder != null && stopLossOrder != null)
            {
                mainOrder.TakeProfit = takeProfitOrder.LimitPrice;
                mainOrder.TakeOrderId = takeProfitOrder.OrderId;
                orders.TryAdd(takeProfitOrder.OrderId, takeProfitOrder);
                bufferedOrders.TryRemove(takeProfitOrder.OrderId, out var _);
                mainOrder.StopLoss = stopLossOrder.StopPrice;
                mainOrder.StopOrderId = stopLossOrder.OrderId;
                orders.TryAdd(stopLossOrder.OrderId, stopLossOrder);
                bufferedOrders.TryRemove(stopLossOrder.OrderId, out var _);
                // All three orders get the same group ID, made of the main, take-profit and
                // stop-loss IDs in that order joined by a separator string.
                string groupId = $"{mainOrder.OrderId}{a.ba.냂낷()}{takeProfitOrder.OrderId}{a.ba.냂낷()}{stopLossOrder.OrderId}";
                mainOrder.OrdersGroupId = groupId;
                takeProfitOrder.OrdersGroupId = groupId;
                stopLossOrder.OrdersGroupId = groupId;
            }
            // Only the main order of each group goes into the result, so there is one result entry
            // per group and the legs are stored without being reported.
            result.Add(mainOrder);
            orders.TryAdd(mainOrder.OrderId, mainOrder);
            bufferedOrders.TryRemove(mainOrder.OrderId, out var _);
            // Moves the remaining group members, including any leg that was not attached, into the
            // settled store; TryAdd leaves an order already settled under the same ID in place.
            foreach (BrokerOrder groupOrder in group)
            {
                orders.TryAdd(groupOrder.OrderId, groupOrder);
                bufferedOrders.TryRemove(groupOrder.OrderId, out var _);
            }
        }
        // Once buffering is off, later Adds go straight to the settled store until StartBuffering
        // is called again.
        IsBuffering = false;
        return result;
    }
}
