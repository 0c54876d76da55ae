/*
 * Groups copied orders into an OCO link once both the source orders and their copies exist.
 * ScheduleLinking queues one item per source group id, and each TryLinkOrders pass checks every
 * queued item in three stages. First it finds at least two source orders with that group id on the
 * parent account. Then it maps each one to a copied order id through context.LinkedOrders, and
 * finally it finds every copied order on the current connection. When all are found a
 * LinkOCORequestParameters request is sent; items older than fifteen seconds are dropped instead.
 */
using LocalCopyTradingPanel.BusinessLayer;
using TradingPlatform.BusinessLayer;

namespace LocalCopyTradingPanel.Misc;

/// <summary>
///     Позволяет связать текущие ордера в OCO-группу, дождавшись создания ордеров
/// </summary>
internal class OrdersLinker : IDisposable
{
    private readonly ICopyTradingDependencyContext context;
    private readonly List<OrderLinkerItem> items;
    private readonly object locker;
    /// <summary>
    /// Group ids that are currently queued; an id is removed when its item completes or expires, so
    /// the same group can be scheduled again.
    /// </summary>
    private readonly HashSet<string> handledOcoGroups;
    /// <summary>
    /// Set while a pass runs, so an overlapping TryLinkOrders call returns at once instead of
    /// waiting or processing the same items twice.
    /// </summary>
    private bool isProcessingNow;
    /// <summary>
    /// Age after which an unfinished item is abandoned without sending a link request.
    /// </summary>
    private static readonly TimeSpan timeout = TimeSpan.FromSeconds(15);

    public OrdersLinker(ICopyTradingDependencyContext context)
    {
        this.context = context;
        items = new List<OrderLinkerItem>();
        handledOcoGroups = new HashSet<string>();
        locker = new object();
    }

    public void ScheduleLinking(string parentGroupId)
    {
        // Adding to the set first makes a repeated call for the same group a no-op while it is
        // pending; the set is touched under the lock, so calls may come from any thread.
        lock (locker)
        {
            if (!handledOcoGroups.Add(parentGroupId)) return;
        }

        var item = new OrderLinkerItem()
        {
            ParentGroupId = parentGroupId,
        };

        lock (locker)
        {
            items.Add(item);
        }
    }

    public void TryLinkOrders()
    {
        OrderLinkerItem[] itemsCopy;
        lock (locker)
        {
            if (isProcessingNow) return;
            
            isProcessingNow = true;

            // Items are processed from a snapshot outside the lock, so ScheduleLinking can add
            // items during a pass; those are picked up on the next pass.
            itemsCopy = items.ToArray();
        }

        try
        {
            var itemsToRemove = new List<OrderLinkerItem>();
            foreach (var item in itemsCopy)
            {
                ProcessItem(item, itemsToRemove);
            }

            lock (locker)
            {
                // Only finished or expired items are removed; the rest keep their partly found
                // orders and resume at the first unmet stage on the next pass.
                foreach (var itemToRemove in itemsToRemove)
                {
                    handledOcoGroups.Remove(itemToRemove.ParentGroupId);
                    items.Remove(itemToRemove);
                }
            }
        }
        catch (Exception ex)
        {
            context.ParentContext.Logger.DebugLog(context.ToString(), ex.GetFullMessageRecursive(), nameof(TryLinkOrders));
        }
        finally
        {
            lock (locker)
            {
                // Reset in finally so that an exception, which is only logged, doesn't block every
                // later pass.
                isProcessingNow = false;
            }
        }
    }

    public void Dispose()
    {
        lock (locker)
        {
            items.Clear();
        }
    }

    private void ProcessItem(OrderLinkerItem item, List<OrderLinkerItem> itemsToRemove)
    {
        // Example: an item created sixteen seconds ago is dropped even if some of its orders were
        // already found.
        if (Core.Instance.TimeUtils.DateTimeUtcNow - item.CreationTime > timeout)
        {
            itemsToRemove.Add(item);
            return;
        }

        // Each lookup runs only while its stage is unmet, so results already found stay on the
        // item across passes; returning early leaves the item queued for a retry.
        if (!item.IsParentOrdersExists && !TryFindParentOrders(item.ParentGroupId)) return;

        if (!item.IsCurrentOrdersLinked && !TryFindLinkedOrders()) return;

        if (!item.IsCurrentOrdersExists && !TryFindCurrentOrders()) return;

        // Example: source orders A and B with copies a and b give CurrentOrders {a, b}, both
        // resolved, so a and b are sent to be linked.
        var parameters = new LinkOCORequestParameters()
        {
            OrdersToLink = item.CurrentOrders.Values.ToList(),
            SendingSource = $"{nameof(OrdersLinker)}: ({context.ParentContext.BotName})"
        };

        Core.Instance.SendCustomRequest(context.ConnectionId, parameters);

        // Removed once the request is sent; the request's result is not checked here.
        itemsToRemove.Add(item);

        #region Local Functions

        bool TryFindParentOrders(string groupId)
        {
            var orders = context.ParentContext.Account?.Connection?.BusinessObjects?.Orders?
                .Where(o => o.GroupId == groupId && o.Account.Equals(context.ParentContext.Account))
                .ToArray();

            if (orders is not null)
            {
                foreach (var order in orders)
                {
                    item.ParentOrders.Add(order);
                }
            }

            // Fewer than two matches leaves this stage unmet; any orders found so far stay in the
            // set for the next try.
            return item.IsParentOrdersExists;
        }

        bool TryFindLinkedOrders()
        {
            foreach (var parentOrder in item.ParentOrders)
            {
                if (context.LinkedOrders.TryGetDirect(parentOrder.Id, out var linkedOrderId))
                {
                    // Copies are keyed by id with a null order until TryFindCurrentOrders resolves
                    // them; TryAdd ignores an id that is already present.
                    item.CurrentOrders.TryAdd(linkedOrderId, null);
                }
            }

            // Met only when every source order has a copy id; for example, three sources but only
            // two mapped ids keep this stage pending.
            return item.IsCurrentOrdersLinked;
        }

        bool TryFindCurrentOrders()
        {
            // Only ids that are still unresolved are searched, so orders found on earlier passes
            // aren't looked up again.
            var currentOrdersToFindIds = item.CurrentOrders.Where(i => i.Value is null).Select(i => i.Key).ToArray();
            for (int i = 0; i < currentOrdersToFindIds.Length; i++)
            {
                var orderId = currentOrdersToFindIds[i];
                var currentOrder = context.Connection?.BusinessObjects?.Orders?.FirstOrDefault(o => o.Id == orderId);
                if (currentOrder is not null)
                {
                    item.CurrentOrders[orderId] = currentOrder;
                }
            }

            return item.IsCurrentOrdersExists;
        }

        #endregion Local Functions
    }

    private class OrderLinkerItem
    {
        public DateTime CreationTime { get; }
        public string ParentGroupId { get; init; }
        public HashSet<IOrder> ParentOrders { get; }
        public Dictionary<string, IOrder> CurrentOrders { get; }

        /// <summary>
        /// Each stage flag includes the one before it, so a later flag can be true only when all
        /// earlier stages hold.
        /// </summary>
        public bool IsParentOrdersExists => ParentOrders.Count >= 2;
        public bool IsCurrentOrdersLinked => IsParentOrdersExists && CurrentOrders.Count == ParentOrders.Count;
        public bool IsCurrentOrdersExists => IsCurrentOrdersLinked && CurrentOrders.All(i => i.Value is not null);

        public OrderLinkerItem()
        {
            CreationTime = Core.Instance.TimeUtils.DateTimeUtcNow;
            ParentOrders = new HashSet<IOrder>();
            CurrentOrders = new Dictionary<string, IOrder>();
        }
    }
}
