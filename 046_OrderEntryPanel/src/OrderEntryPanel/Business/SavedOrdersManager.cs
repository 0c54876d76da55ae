/*
 * Keeps SavedOrder objects built from order request parameters, and the named groups they belong
 * to, in two dictionaries, each guarded by its own lock object. Membership is stored on each
 * order's SavedGroupId, so group operations change orders and then raise OrderModified per order,
 * while OrderAdded and OrderRemoved follow adding and deleting orders. Events are raised after the
 * locks are released. Settings saves both collections, and restoring them replaces each
 * dictionary's contents without raising events. The connection-state methods report the connection
 * ids of saved orders' symbols and, on a state change, look up those orders' symbols and accounts
 * again.
 */
using OrderEntryPanel.Models.SavedOrders;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace OrderEntryPanel.Business
{
    internal class SavedOrdersManager : ICustomizable, IConnectionStateDependent
    {
        public event EventHandler<SavedOrder> OrderAdded;

        public event EventHandler<SavedOrder> OrderModified;

        public event EventHandler<SavedOrder> OrderRemoved;

        private readonly IDictionary<string, SavedOrder> ordersCache;
        /// <summary>
        /// The two locks are never held at the same time: every method that touches both releases
        /// the group lock before taking the order lock or the other way round.
        /// </summary>
        private readonly object ordersCacheLocker;
        private readonly IDictionary<string, SavedOrdersGroup> groupsCache;
        private readonly object groupsCacheLocker;
        private readonly ConnectionStateObserver connectionStateObserver;

        /// <summary>
        /// Returns an array snapshot, so callers can iterate it without holding the lock.
        /// </summary>
        public SavedOrder[] SavedOrders
        {
            get
            {
                lock (ordersCacheLocker)
                {
                    return ordersCache.Values.ToArray();
                }
            }
        }

        public SavedOrdersGroup[] Groups
        {
            get
            {
                lock (groupsCacheLocker)
                {
                    return groupsCache.Values.ToArray();
                }
            }
        }

        public IList<SettingItem> Settings
        {
            get
            {
                // Each order and group becomes a child group named with its prefix plus its
                // UniqueId, holding that object's own settings.
                return new List<SettingItem>
                {
                    new SettingItemGroup("savedOrders", SavedOrders.Select(savedOrder => new SettingItemGroup("savedOrder-" + savedOrder.UniqueId, savedOrder.Settings) as SettingItem).ToList()),
                    new SettingItemGroup("savedOrdersGroups", Groups.Select(group => new SettingItemGroup("savedOrdersGroup-" + group.UniqueId, group.Settings) as SettingItem).ToList()),
                };
            }

            set
            {
                var savedOrders = new List<SavedOrder>();
                // When no list is found the list stays empty, and SetSavedOrders still clears the
                // cache.
                if (SettingItemExtensions.GetValue<IList<SettingItem>>(value, "savedOrders") is IList<SettingItem> savedOrderItemsSetting)
                {
                    foreach (SettingItem savedOrderItemSetting in savedOrderItemsSetting)
                    {
                        // Children whose value is not a settings list, or whose name lacks the
                        // prefix, are skipped.
                        if (savedOrderItemSetting.Value is IList<SettingItem> settings && savedOrderItemSetting.Name.StartsWith("savedOrder"))
                        {
                            var savedOrder = new SavedOrder
                            {
                                Settings = settings,
                            };
                            savedOrders.Add(savedOrder);
                        }
                    }
                }
                // Orders are restored before groups; neither step raises events.
                SetSavedOrders(savedOrders);
                var savedOrderGroups = new List<SavedOrdersGroup>();
                if (SettingItemExtensions.GetValue<IList<SettingItem>>(value, "savedOrdersGroups") is IList<SettingItem> savedOrderGroupItemsSetting)
                {
                    foreach (SettingItem savedOrderGroupItemSetting in savedOrderGroupItemsSetting)
                    {
                        if (savedOrderGroupItemSetting.Value is IList<SettingItem> settings && savedOrderGroupItemSetting.Name.StartsWith("savedOrdersGroup"))
                        {
                            var group = new SavedOrdersGroup
                            {
                                Settings = settings,
                            };
                            savedOrderGroups.Add(group);
                        }
                    }
                }
                SetOrdersGroups(savedOrderGroups);
            }
        }

        public SavedOrdersManager()
        {
            ordersCache = new Dictionary<string, SavedOrder>();
            ordersCacheLocker = new object();
            groupsCache = new Dictionary<string, SavedOrdersGroup>();
            groupsCacheLocker = new object();
            connectionStateObserver = new ConnectionStateObserver(
                this,
                ConnectionStateObserverPriority.Normal,
                ConnectionState.Connecting, ConnectionState.Connected, ConnectionState.Reconnection);
        }

        public void AddOrder(OrderRequestParameters requestParameters)
        {
            var order = new SavedOrder(requestParameters);
            lock (ordersCacheLocker)
            {
                // Dictionary.Add throws ArgumentException if an order with the same UniqueId is
                // already stored.
                ordersCache.Add(order.UniqueId, order);
            }
            // Raised outside the lock, so handlers do not run while the order lock is held.
            OnOrderAdded(order);
        }

        public void ModifyOrder(string orderId, OrderRequestParameters requestParameters)
        {
            SavedOrder savedOrder;
            lock (ordersCacheLocker)
            {
                // The indexer throws KeyNotFoundException for an unknown id; UpdateFrom then runs
                // outside the lock.
                savedOrder = ordersCache[orderId];
            }
            savedOrder.UpdateFrom(requestParameters);
            OnOrderModified(savedOrder);
        }

        internal void Dispose()
        {
            // Clears both dictionaries without taking their locks and without raising events.
            ordersCache.Clear();
            groupsCache.Clear();
        }

        public void RemoveOrder(string orderId)
        {
            SavedOrder savedOrder;
            lock (ordersCacheLocker)
            {
                // An unknown id throws here before anything is removed.
                savedOrder = ordersCache[orderId];
                ordersCache.Remove(orderId);
            }
            OnOrderRemoved(savedOrder);
        }

        public void CreateGroup(string name, IEnumerable<SavedOrder> orders)
        {
            SavedOrdersGroup group;
            lock (groupsCacheLocker)
            {
                // The index tells apart groups that share a name; for example, with two "Spot"
                // groups at indexes 0 and 1 the new one gets 2.
                var nameIndex = FindAvailableGroupIndex(name);
                group = new SavedOrdersGroup(name, nameIndex);
                groupsCache.Add(group.UniqueId, group);
            }
            // The passed orders are not looked up in the cache; each one is re-pointed to the new
            // group and reported as modified.
            foreach (SavedOrder savedOrder in orders)
            {
                savedOrder.SavedGroupId = group.UniqueId;
                OnOrderModified(savedOrder);
            }
        }

        public void RenameGroup(string groupId, string newName)
        {
            lock (groupsCacheLocker)
            {
                // An unknown group id is ignored silently, and no event is raised on rename.
                if (!groupsCache.TryGetValue(groupId, out SavedOrdersGroup group))
                {
                    return;
                }
                // Passing the group's own id keeps it from colliding with its current index when
                // the name stays the same.
                var nameIndex = FindAvailableGroupIndex(newName, group.UniqueId);
                group.Name = newName;
                group.NameIndex = nameIndex;
            }
        }

        public void RemoveGroup(string groupId)
        {
            // The default group id is never removed from the group dictionary, but its orders are
            // still deleted below.
            if (groupId != SavedOrderTableItem.DEFAULT_GROUP)
            {
                lock (groupsCacheLocker)
                {
                    groupsCache.Remove(groupId);
                }
            }
            List<SavedOrder> removedSavedOrders;
            lock (ordersCacheLocker)
            {
                // ToList materialises the matches first, because removing from the dictionary
                // while enumerating its Values would throw.
                removedSavedOrders = ordersCache.Values.Where(o => o.SavedGroupId == groupId).ToList();
                foreach (SavedOrder savedOrder in removedSavedOrders)
                {
                    ordersCache.Remove(savedOrder.UniqueId);
                }
            }
            foreach (SavedOrder savedOrder in removedSavedOrders)
            {
                OnOrderRemoved(savedOrder);
            }
        }

        public void Ungroup(string groupId)
        {
            lock (groupsCacheLocker)
            {
                groupsCache.Remove(groupId);
            }
            List<SavedOrder> changedSavedOrders;
            lock (ordersCacheLocker)
            {
                // Unlike RemoveGroup, the orders are kept and moved to the default group.
                changedSavedOrders = ordersCache.Values.Where(o => o.SavedGroupId == groupId).ToList();
            }
            foreach (SavedOrder savedOrder in changedSavedOrders)
            {
                savedOrder.SavedGroupId = SavedOrderTableItem.DEFAULT_GROUP;
                OnOrderModified(savedOrder);
            }
        }

        public void MoveToGroup(IEnumerable<SavedOrder> orders, string groupId)
        {
            var emptyGroupIdsToCheck = new HashSet<string>();
            foreach (SavedOrder savedOrder in orders)
            {
                // Orders already in the target group are skipped and raise no event.
                if (savedOrder.SavedGroupId == groupId)
                {
                    continue;
                }
                // Previous groups are collected and checked only after all moves, so a group is
                // removed once no order refers to it.
                if (!string.IsNullOrEmpty(savedOrder.SavedGroupId))
                {
                    emptyGroupIdsToCheck.Add(savedOrder.SavedGroupId);
                }
                savedOrder.SavedGroupId = groupId;
                OnOrderModified(savedOrder);
            }
            foreach (string emptyGroupId in emptyGroupIdsToCheck)
            {
                RemoveGroupIfEmpty(emptyGroupId);
            }
        }

        public void RemoveFromGroup(IEnumerable<SavedOrder> orders)
        {
            var emptyGroupIdsToCheck = new HashSet<string>();
            foreach (SavedOrder savedOrder in orders)
            {
                if (!string.IsNullOrEmpty(savedOrder.SavedGroupId))
                {
                    emptyGroupIdsToCheck.Add(savedOrder.SavedGroupId);
                }
                savedOrder.SavedGroupId = SavedOrderTableItem.DEFAULT_GROUP;
                OnOrderModified(savedOrder);
            }
            foreach (string emptyGroupId in emptyGroupIdsToCheck)
            {
                RemoveGroupIfEmpty(emptyGroupId);
            }
        }

        private void SetSavedOrders(IEnumerable<SavedOrder> savedOrders)
        {
            lock (ordersCacheLocker)
            {
                ordersCache.Clear();
                foreach (SavedOrder savedOrder in savedOrders)
                {
                    ordersCache.Add(savedOrder.UniqueId, savedOrder);
                }
            }
        }

        private void SetOrdersGroups(IEnumerable<SavedOrdersGroup> groups)
        {
            lock (groupsCacheLocker)
            {
                groupsCache.Clear();
                foreach (SavedOrdersGroup group in groups)
                {
                    groupsCache.Add(group.UniqueId, group);
                }
            }
        }

        private void OnOrderAdded(SavedOrder savedOrder)
        {
            OrderAdded?.InvokeSafely(this, savedOrder);
        }

        private void OnOrderModified(SavedOrder savedOrder)
        {
            OrderModified?.InvokeSafely(this, savedOrder);
        }

        private void OnOrderRemoved(SavedOrder savedOrder)
        {
            OrderRemoved?.InvokeSafely(this, savedOrder);
        }

        /// <summary>
        /// Returns the lowest index from 0 upward that other groups with this name do not use, by
        /// walking their indexes in order until one differs from its position; indexes 0, 1, 3 give
        /// 2, indexes 0, 1, 2 give 3, indexes 1, 2 give 0, and no matches give 0. Both callers run
        /// it under groupsCacheLocker.
        /// </summary>
        private int FindAvailableGroupIndex(string groupName, string groupId = null)
        {
            SavedOrdersGroup[] sortedGroups = groupsCache.Values
                .Where(g => g.Name == groupName && (groupId == null || g.UniqueId != groupId))
                .OrderBy(g => g.NameIndex)
                .ToArray();
            for (var i = 0; i <= sortedGroups.Length; ++i)
            {
                if (i == sortedGroups.Length)
                {
                    return i;
                }
                if (sortedGroups[i].NameIndex != i)
                {
                    return i;
                }
            }
            return 0;
        }

        private void RemoveGroupIfEmpty(string groupId)
        {
            // SavedOrders takes the order lock for its snapshot; the group lock is taken only
            // afterwards to remove the group.
            if (SavedOrders.Where(o => o.SavedGroupId == groupId).Any())
            {
                return;
            }
            lock (groupsCacheLocker)
            {
                groupsCache.Remove(groupId);
            }
        }

        public ConnectionDependency GetConnectionStateDependency()
        {
            var dependencies = new ConnectionDependency
            {
                Behavior = ConnectionDependencyBehavior.DependOnAllSymbolsConnections,
                DependentConnectionsIds = SavedOrders.Select(o => o.Symbol?.ConnectionId).Distinct().ToArray(),
            };
            return dependencies;
        }

        public void OnConnectionStateChanged(Connection connection, ConnectionStateChangedEventArgs e)
        {
            // Orders are matched by their own ConnectionId, then their symbol and account are
            // replaced by objects Core.Instance returns for their info; no events are raised.
            List<SavedOrder> savedOrders = SavedOrders.Where(o => o.ConnectionId == connection.Id).ToList();
            foreach (SavedOrder savedOrder in savedOrders)
            {
                if (savedOrder.Symbol != null)
                {
                    savedOrder.Symbol = Core.Instance.GetSymbol(savedOrder.Symbol.CreateInfo());
                }
                if (savedOrder.Account != null)
                {
                    savedOrder.Account = Core.Instance.GetAccount(savedOrder.Account.CreateInfo());
                }
            }
        }
    }
}
