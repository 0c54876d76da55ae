/*
 * Keeps one news feed per connection, keyed by connection id, along with the shared time range
 * used for loading. Connection state callbacks create a feed when a connection comes up and passes
 * the "Allow news" rule, or they switch an existing feed's Allowed flag, then raise FeedsUpdate so
 * views rebuild. Each feed's events are re-raised from here: a settings change triggers a reload
 * over RequestsRange, a status change becomes LoadingStatusChanged, and item batches and clears
 * pass straight through. Settings saves each feed's settings as a group named by connection id,
 * plus the range, and its setter restores them by those names.
 */
namespace NewsPanel
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;

    internal sealed class LoadNewParamsHolder : IConnectionStateDependent, IDisposable, ICustomizable
    {
        /// <summary>
        /// Keyed by connection id. Entries are removed only by Dispose, so a disconnected
        /// connection's feed stays here with Allowed set to false.
        /// </summary>
        private readonly ConcurrentDictionary<string, NewsFeedSettingsHolder> feeds;
        private readonly ConnectionStateObserver connectionStateObserver;

        public LoadNewParamsHolder()
        {
            this.feeds = new ConcurrentDictionary<string, NewsFeedSettingsHolder>();
            // Defaults to the first entry that AllowedRanges yields; a saved value applied through
            // Settings replaces it.
            this.RequestsRange = this.AllowedRanges.First().Value;
            // Registers this object for the listed connection states. OnConnectionStateChanged
            // treats every state other than CONNECTED and RECONNECT_SUCCESS as a loss.
            this.connectionStateObserver = new ConnectionStateObserver(
                this,
                ConnectionStateObserverPriority.MEDIUM,
                ConnectionState.CONNECTED, ConnectionState.DISCONNECTED, ConnectionState.RECONNECT_SUCCESS);
        }

        internal event Action FeedsUpdate;

        internal event Action LoadingStatusChanged;

        internal event Action<IEnumerable<NewsArticle>, CancellationToken> AddItems;

        internal event Action<string> ClearItems;

        /// <summary>
        /// Feeds of disconnected connections stay in the dictionary but are filtered out here, so
        /// views and ReloadAll see only live ones.
        /// </summary>
        public IEnumerable<NewsFeedSettingsHolder> AllAllowedFeeds => this.feeds.Values.Where(x => x.Allowed);

        /// <summary>
        /// Builds a fresh dictionary on every read, so callers can't change the shared set; the
        /// keys are display labels. "Today" uses the UTC_DAY range type, while the other entries
        /// are CURRENT ranges of their period.
        /// </summary>
        public Dictionary<string, DateTimeRange> AllowedRanges
        {
            get
            {
                return new Dictionary<string, DateTimeRange>
                {
                    ["Last hour"] = new DateTimeRange(Period.HOUR1, DateTimeRangeType.CURRENT),
                    ["Last 3 hours"] = new DateTimeRange(Period.HOUR3, DateTimeRangeType.CURRENT),
                    ["Last 6 hours"] = new DateTimeRange(Period.HOUR6, DateTimeRangeType.CURRENT),
                    ["Last 12 hours"] = new DateTimeRange(Period.HOUR12, DateTimeRangeType.CURRENT),
                    ["Today"] = new DateTimeRange(Period.DAY1, DateTimeRangeType.UTC_DAY),
                    ["Last Week"] = new DateTimeRange(Period.WEEK1, DateTimeRangeType.CURRENT),
                    ["Last Month"] = new DateTimeRange(Period.MONTH1, DateTimeRangeType.CURRENT),
                };
            }
        }

        public DateTimeRange RequestsRange { get; set; }

        public void Initialize()
        {
            // Creates feeds only for connections that are already connected and allowed by the
            // rule. Nothing is loaded here; loading comes from ReloadAll or a later settings
            // change.
            foreach (var connection in Core.Instance.Connections.Connected)
            {
                if (Core.Instance.RulesManager.IsAllowed("Allow news", connection.Id).Status != TradingOperationStatus.NotAllowed)
                {
                    this.CreateFeed(connection);
                }
            }
        }

        public ConnectionDependency GetConnectionStateDependency()
        {
            return ConnectionDependency.TotalDependency;
        }

        public void OnConnectionStateChanged(Connection connection, ConnectionStateChangedEventArgs e)
        {
            try
            {
                // A lost connection keeps its feed but marks it not allowed. The feed's Allowed
                // setter unsubscribes from live updates and raises SettingsChanged, which reloads
                // the feed and so clears that connection's items without fetching any.
                if (e.NewState != ConnectionState.CONNECTED && e.NewState != ConnectionState.RECONNECT_SUCCESS)
                {
                    if (this.feeds.TryGetValue(connection.Id, out var feed))
                    {
                        feed.Allowed = false;
                        this.FeedsUpdate?.Invoke();
                    }

                    return;
                }

                if (Core.Instance.RulesManager.IsAllowed("Allow news", connection.Id).Status == TradingOperationStatus.NotAllowed)
                {
                    return;
                }

                // A new feed is loaded at once. An existing feed is allowed again instead: its
                // Allowed setter restores its settings and raises SettingsChanged, which triggers
                // the reload through Feed_SettingsChanged.
                if (!this.feeds.TryGetValue(connection.Id, out var currentFeed))
                {
                    currentFeed = this.CreateFeed(connection);
                    currentFeed.Reload(this.RequestsRange);
                }
                else
                {
                    currentFeed.Allowed = true;
                }

                this.FeedsUpdate?.Invoke();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        public void Dispose()
        {
            this.connectionStateObserver?.Dispose();
            // Handlers are detached before each feed is disposed, so a load still running on a
            // task cannot reach this object's listeners afterwards.
            foreach (var feed in this.feeds.Values)
            {
                feed.SettingsChanged -= this.Feed_SettingsChanged;
                feed.SatusChanged -= this.Feed_SatusChanged;
                feed.AddItems -= this.Feed_AddItems;
                feed.ClearItems -= this.Feed_ClearItems;
                feed.Dispose();
            }

            this.feeds.Clear();
        }

        public IList<SettingItem> Settings
        {
            get
            {
                List<SettingItem> feedsSettings = new();

                // Each group is named by connection id, which the setter uses to find the feed
                // again. Feeds not currently allowed are still saved but hidden from the settings
                // screen.
                foreach (var item in this.feeds)
                {
                    var innerFeed = item.Value;
                    var innerFeedSettings = new SettingItemGroup(item.Key, innerFeed.Settings, 0)
                    {
                        Text = innerFeed.Name,
                        VisibilityMode = innerFeed.Allowed ? VisibilityMode.Default : VisibilityMode.Hidden,
                    };

                    feedsSettings.Add(innerFeedSettings);
                }

                // The range is saved with the feeds' settings as a hidden item.
                feedsSettings.Add(new SettingItemRangeSelector(nameof(this.RequestsRange), this.RequestsRange, 0)
                {
                    VisibilityMode = VisibilityMode.Hidden,
                });

                return feedsSettings;
            }

            set
            {
                // Items are matched by name. The range entry replaces RequestsRange, a group
                // applies to the feed with that connection id, and groups for connections without
                // a feed are skipped, as is anything else. A failing item is logged without
                // stopping the rest.
                foreach (var item in value)
                {
                    try
                    {
                        if (item.Name == nameof(this.RequestsRange))
                        {
                            if (item.Value is DateTimeRange newValue)
                            {
                                this.RequestsRange = newValue;
                            }

                            continue;
                        }

                        if (item is not SettingItemGroup newSettings || !this.feeds.TryGetValue(item.Name, out var currentFeeds))
                        {
                            continue;
                        }

                        // The feed's Settings setter throws on null, so a group whose Value is not
                        // a setting list is logged by the catch below.
                        currentFeeds.Settings = newSettings.Value as IList<SettingItem>;
                    }
                    catch (Exception ex)
                    {
                        Core.Instance.Loggers.Log(ex);
                    }
                }
            }
        }

        /// <summary>
        /// Each allowed feed cancels its own running load and starts a new one over RequestsRange.
        /// </summary>
        internal void ReloadAll()
        {
            foreach (var feed in this.AllAllowedFeeds)
            {
                feed.Reload(this.RequestsRange);
            }
        }

        /// <summary>
        /// Wires the feed's four events to the forwarding handlers below before storing it under
        /// the connection id.
        /// </summary>
        private NewsFeedSettingsHolder CreateFeed(Connection connection)
        {
            var feed = new NewsFeedSettingsHolder(connection.Id, connection.Name);
            feed.SettingsChanged += this.Feed_SettingsChanged;
            feed.SatusChanged += this.Feed_SatusChanged;
            feed.AddItems += this.Feed_AddItems;
            feed.ClearItems += this.Feed_ClearItems;
            this.feeds[connection.Id] = feed;
            return feed;
        }

        /// <summary>
        /// Any change to a feed's settings, enabled flag or allowed flag lands here and restarts
        /// that feed's load with the current range.
        /// </summary>
        private void Feed_SettingsChanged(NewsFeedSettingsHolder feed)
        {
            feed.Reload(this.RequestsRange);
        }

        private void Feed_SatusChanged(FeedLoadingStaus obj)
        {
            this.LoadingStatusChanged?.Invoke();
        }

        /// <summary>
        /// Batches from a load carry that load's token, while live updates carry
        /// CancellationToken.None, so a listener can drop results from a load that a newer one has
        /// cancelled.
        /// </summary>
        private void Feed_AddItems(IEnumerable<NewsArticle> arg1, CancellationToken arg2)
        {
            this.AddItems?.Invoke(arg1, arg2);
        }

        /// <summary>
        /// The argument is the connection id whose items should be removed.
        /// </summary>
        private void Feed_ClearItems(string obj)
        {
            this.ClearItems?.Invoke(obj);
        }
    }
}
