/*
 * Keeps the shared, size-limited list of recently connected connection groups, ordered by when
 * each group last connected. A change to Connecting or Connected records the group from a
 * background task. AddConnectionGroup moves an existing group to the newest slot, or adds a new
 * one and evicts the oldest past the limit, then raises the matching event. The list is also
 * exposed through Settings as numbered group-name items, and every read or write of the cache
 * happens under one lock.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;



namespace ConnectionScreenPlugin
{
    using System.Threading.Tasks;

    /// <summary>
    /// Singleton manager for recent connections.
    /// </summary>
    internal class RecentConnectionManager : ICustomizable
    {
        /// <summary>
        /// Connection information cache.
        /// </summary>
        private readonly SortedDictionary<DateTime, string> connectionInfoCache;

        /// <summary>
        /// Connections subscription flag.
        /// </summary>
        private bool connectionStateSubscribed;

        /// <summary>
        /// Last connection time.
        /// </summary>
        private DateTime lastConnectionTime;

        /// <summary>
        /// Singleton instance.
        /// </summary>
        private static RecentConnectionManager instance;

        /// <summary>
        /// Returns a copy of the group names, oldest first, taken under the lock so callers can
        /// iterate without holding it.
        /// </summary>
        public string[] Cache
        {
            get
            {
                lock (connectionStateChangedLockKey)
                {
                    return this.connectionInfoCache.Values.ToArray();
                }
            }
        }

        /// <summary>
        /// Cache have recent items.
        /// </summary>
        public bool HasItems
        {
            get
            {
                lock (connectionStateChangedLockKey)
                {
                    return this.connectionInfoCache.Count > 0;
                }
            }
        }

        /// <summary>
        /// Recent connections limit.
        /// </summary>
        public int ConnectionLimit { get; private set; }

        /// <summary>
        /// When false, a reconnect to a group already listed leaves its position alone, and only
        /// new groups are added.
        /// </summary>
        public bool AllowUpdateTimePosition { get; set; }

        /// <summary>
        /// Signal, executed when new connection added.
        /// </summary>
        public event Action<string> OnConnectionAdded;

        /// <summary>
        /// Signal, executed when connection modified.
        /// </summary>
        public event Action<string> OnConnectionModified;

        /// <summary>
        /// Signal, executed when connection removed.
        /// </summary>
        public event Action<string> OnConnectionRemoved;

        #region Singleton

        /// <summary>
        /// Created lazily on first access; the getter takes no lock.
        /// </summary>
        public static RecentConnectionManager Instance
        {
            get
            {
                if (instance == null)
                {
                    instance = new RecentConnectionManager();
                }
                return instance;
            }
        }

        #endregion Singleton

        /// <summary>
        /// Guards connectionInfoCache and lastConnectionTime; Monitor locks are reentrant, so
        /// AddConnectionGroup can lock again inside the state-change task's lock.
        /// </summary>
        readonly object connectionStateChangedLockKey = new Object();

        public RecentConnectionManager()
        {
            this.connectionInfoCache = new SortedDictionary<DateTime, string>();
            // At most 10 groups; AddConnectionGroup evicts the oldest past this.
            this.ConnectionLimit = 10;
            this.AllowUpdateTimePosition = false;
        }

        /// <summary>
        /// Initializes recent connections.
        /// </summary>
        internal void Initialize()
        {
            // The flag keeps repeated Initialize calls from subscribing twice.
            if (!this.connectionStateSubscribed)
            {
                Core.Instance.Connections.ConnectionStateChanged += this.Connections_ConnectionStateChanged;
                this.connectionStateSubscribed = true;
            }
        }

        internal void AddConnectionGroup(string groupName)
        {
            lock (connectionStateChangedLockKey)
            {
                // An existing group is taken out and re-added under a fresh key, which moves it to
                // the newest position.
                bool groupWasFound = this.connectionInfoCache.ContainsValue(groupName);
                if (groupWasFound)
                {
                    this.TryRemoveFromCache(groupName);
                }

                this.lastConnectionTime = this.GenerateAllowedTime();
                this.connectionInfoCache[this.lastConnectionTime] = groupName;
                // Only a new group can grow the list, so eviction runs only then; e.g. with 10
                // groups, adding an 11th drops First(), the oldest key, and raises
                // OnConnectionRemoved before OnConnectionAdded.
                if (!groupWasFound && (this.connectionInfoCache.Count > this.ConnectionLimit))
                {
                    var pair = this.connectionInfoCache.First();
                    this.connectionInfoCache.Remove(pair.Key);

                    this.OnConnectionRemoved?.InvokeSafely(pair.Value);
                }

                // Events are raised while the lock is held.
                if (groupWasFound)
                {
                    this.OnConnectionModified?.InvokeSafely(groupName);
                }
                else
                {
                    this.OnConnectionAdded?.InvokeSafely(groupName);
                }
            }
        }

        internal void RemoveConnectionGroup(string groupName)
        {
            bool removed;
            lock (connectionStateChangedLockKey)
            {
                // The event is raised after the lock is released, and only if an entry was
                // removed.
                removed = this.TryRemoveFromCache(groupName);
            }

            if (removed)
            {
                this.OnConnectionRemoved?.InvokeSafely(groupName);
            }
        }

        internal void Dispose()
        {
            if (this.connectionStateSubscribed)
            {
                Core.Instance.Connections.ConnectionStateChanged -= this.Connections_ConnectionStateChanged;
                this.connectionStateSubscribed = false;
            }

            lock (connectionStateChangedLockKey)
            {
                this.connectionInfoCache?.Clear();
            }
        }

        private void Connections_ConnectionStateChanged(object sender, ConnectionStateChangedEventArgs e)
        {
            // Connecting counts too, so a group is recorded even if that attempt never reaches
            // Connected.
            if (e.NewState == ConnectionState.Connected || e.NewState == ConnectionState.Connecting)
            {
                if (!(sender is Connection connection)) return;

                // Maps the connection back to its ConnectionInfo by id; unmatched ids are ignored.
                var info = Core.Instance.Connections.ConnectionsInfo.FirstOrDefault(ci => ci.ConnectionId.Equals(connection.Id));
                if (info != null)
                {
                    bool known;
                    lock (connectionStateChangedLockKey)
                    {
                        known = this.connectionInfoCache.ContainsValue(info.Group);
                    }

                    // The check and the add use separate locks, so AddConnectionGroup decides
                    // again: an existing group is moved and a new one is added.
                    if (this.AllowUpdateTimePosition || !known)
                    {
                        Task.Factory.StartNew(() =>
                        {
                            //lock to prevent case when both api and instrument side with differ credentials trying to access the same recent connections item
                            lock (connectionStateChangedLockKey)
                            {
                                this.AddConnectionGroup(info.Group);
                            }
                        });
                    }
                }
            }
        }

        /// <summary>
        /// Tries remove connection group from cache.
        /// </summary>
        /// <param name="groupName">Group name.</param>
        /// <returns>True if removed.</returns>
        private bool TryRemoveFromCache(string groupName)
        {
            bool removed = false;
            // Walks a copy because entries are removed during the loop; every entry with this
            // group name goes.
            foreach (var pair in this.connectionInfoCache.ToList())
            {
                if (pair.Value.Equals(groupName))
                {
                    removed = this.connectionInfoCache.Remove(pair.Key);
                }
            }

            return removed;
        }

        /// <summary>
        /// Generates a unique time key for a new cache entry.
        /// </summary>
        private DateTime GenerateAllowedTime()
        {
            // Returns a key strictly later than lastConnectionTime, so keys never collide and
            // sorted order matches insertion order. E.g. if last equals now, the result is now
            // plus 1 tick. A second call in the same tick sees last later than now and gives last
            // plus 1 tick, and once the clock passes last, now is used.
            DateTime result = this.lastConnectionTime;
            if (result < Core.Instance.TimeUtils.DateTimeUtcNow)
            {
                result = Core.Instance.TimeUtils.DateTimeUtcNow;
            }
            else if (result == Core.Instance.TimeUtils.DateTimeUtcNow)
            {
                result = Core.Instance.TimeUtils.DateTimeUtcNow.AddTicks(1);
            }
            else
            {
                result = result.AddTicks(1);
            }

            return result;
        }

        #region ICustomizable

        public IList<SettingItem> Settings
        {
            get
            {
                // Items are named GroupName#0, GroupName#1 and so on, in cache order, oldest
                // first.
                var groupNames = new List<SettingItem>();

                int count = 0;
                lock (connectionStateChangedLockKey)
                {
                    foreach (var connection in this.connectionInfoCache.Values)
                    {
                        groupNames.Add(new SettingItemString($"GroupName#{count++}", connection));
                    }
                }

                return groupNames;
            }

            set
            {
                lock (connectionStateChangedLockKey)
                {
                    // Adds to the existing cache without clearing it, raises no events and does
                    // not apply ConnectionLimit.
                    foreach (var item in value)
                    {
                        if (item.Name.Contains("GroupName#"))
                        {
                            // A key is drawn for every matching item in item order, so loaded
                            // groups keep their stored order and sort after entries already
                            // present.
                            this.lastConnectionTime = this.GenerateAllowedTime();

                            // Check connection with name in connections list
                            if (Core.Instance.Connections.ConnectionsInfo.FirstOrDefault(ci => ci.Group.Equals(item.Value.ToString())) != null)
                            {
                                this.connectionInfoCache.Add(this.lastConnectionTime, item.Value.ToString());
                            }
                        }
                    }
                }
            }
        }

        #endregion ICustomizable
    }
}
