/*
 * Holds one connection's news settings and runs that connection's loads and live subscription. The
 * live subscription is kept only while both Allowed and Enabled are true. Changing either flag, or
 * applying settings, subscribes or unsubscribes and raises SettingsChanged so the owner reloads.
 * Reload runs GetNews on a task, clearing the connection's items first and passing results out
 * through AddItems, while Status and Message report progress. Each new Reload cancels the previous
 * one through loadNewsCTS.
 */
namespace NewsPanel
{
    using System.Collections.Generic;
    using System;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;

    internal sealed class NewsFeedSettingsHolder : ICustomizable, IDisposable
    {
        public readonly string Name;
        public readonly string connectionId;
        /// <summary>
        /// Working copy of the connection's news settings. It is sent as the additional parameters
        /// of every load, subscribe and unsubscribe request.
        /// </summary>
        public List<SettingItem> FeedSettings;
        private bool allowed;
        private bool enabled;
        private FeedLoadingStaus status;
        private CancellationTokenSource loadNewsCTS;

        public NewsFeedSettingsHolder(string connectionId, string name)
        {
            this.allowed = true;
            this.enabled = true;
            this.connectionId = connectionId;
            this.Name = name;
            var connection = Core.Instance.Connections[this.connectionId];
            // Copies the connection's settings and marks each one Forbidden for value-changing
            // behaviour. The feed starts allowed and enabled, so it subscribes to live updates
            // right away.
            this.FeedSettings = connection.NewsFeedSettings.ToList();
            foreach (var setting in this.FeedSettings)
            {
                setting.ValueChangingBehavior = SettingItemValueChangingBehavior.Forbidden;
            }

            this.Subscribe();
        }

        public event Action EnabilityChanged;

        internal event Action<NewsFeedSettingsHolder> SettingsChanged;

        public event Action<FeedLoadingStaus> SatusChanged;

        internal event Action<IEnumerable<NewsArticle>, CancellationToken> AddItems;

        internal event Action<string> ClearItems;

        public bool Allowed
        {
            get
            {
                return this.allowed;
            }

            set
            {
                if (this.allowed == value)
                {
                    return;
                }

                this.allowed = value;
                // Becoming allowed again rebuilds FeedSettings from the connection, then reapplies
                // the values read from the old list, including Enabled.
                if (this.Allowed)
                {
                    var currentSettings = this.Settings;
                    var connection = Core.Instance.Connections[this.connectionId];
                    this.FeedSettings = connection.NewsFeedSettings.ToList();
                    // This setter itself resubscribes and raises SettingsChanged, so the code
                    // below is skipped.
                    this.Settings = currentSettings;
                    return;
                }

                if (this.Allowed && this.Enabled)
                {
                    this.Subscribe();
                }
                else
                {
                    this.Unsubscribe();
                }

                // The owner reloads on this event; the reload clears the connection's items and
                // then stops, because the feed is no longer allowed.
                this.SettingsChanged?.Invoke(this);
            }
        }

        public bool Enabled
        {
            get
            {
                return this.enabled;
            }

            set
            {
                if (this.enabled == value)
                {
                    return;
                }

                this.enabled = value;
                // Example: with Allowed true, unticking sets enabled to false, which unsubscribes.
                // SettingsChanged then makes the owner reload, which clears the items and loads
                // nothing.
                if (this.Allowed && this.Enabled)
                {
                    this.Subscribe();
                }
                else
                {
                    this.Unsubscribe();
                }

                this.EnabilityChanged?.Invoke();
                this.SettingsChanged?.Invoke(this);
            }
        }

        public FeedLoadingStaus Status
        {
            get
            {
                return this.status;
            }

            private set
            {
                // Raised on every assignment, even when the value is unchanged, and on the Reload
                // task's thread when set there.
                this.status = value;
                this.SatusChanged?.Invoke(this.status);
            }
        }

        /// <summary>
        /// Set only by a failing load, to that exception's message.
        /// </summary>
        public string Message { get; private set; }

        public IList<SettingItem> Settings
        {
            get
            {
                // Enabled comes first as a hidden item. The feed settings follow as copies, so
                // edits to the returned list don't touch FeedSettings until the list is assigned
                // back.
                var settings = new List<SettingItem>() { new SettingItemBoolean(nameof(this.Enabled), this.Enabled, 0) { VisibilityMode = VisibilityMode.Hidden } };
                if (this.FeedSettings != null)
                {
                    foreach (var item in this.FeedSettings)
                    {
                        settings.Add(item.GetCopy());
                    }
                }

                return settings;
            }

            set
            {
                if (value is null)
                {
                    throw new ArgumentNullException(nameof(value));
                }

                // Unsubscribes with the current settings before any value changes, so the request
                // matches the subscription being dropped.
                this.Unsubscribe();
                foreach (var item in value)
                {
                    try
                    {
                        if (item.Name == nameof(this.Enabled))
                        {
                            // Written to the field rather than the property, so the property's
                            // subscribe call and events don't fire mid-update; the single check
                            // and SettingsChanged below cover the change.
                            this.enabled = (bool)item.Value;
                            continue;
                        }

                        // A failing item is logged, and the rest are still applied.
                        this.FeedSettings?.UpdateItemValue(item.Name, item.Value);
                    }
                    catch (Exception ex)
                    {
                        Core.Instance.Loggers.Log(ex);
                    }
                }

                if (this.Allowed && this.Enabled)
                {
                    this.Subscribe();
                }

                this.SettingsChanged?.Invoke(this);
            }
        }

        public void Reload(DateTimeRange requestsRange)
        {
            // Cancelling the old source stops its queued task and reaches GetNews through the
            // request's token. The new token is captured for this load.
            this.loadNewsCTS?.Cancel();
            this.loadNewsCTS = new CancellationTokenSource();
            CancellationToken token = this.loadNewsCTS.Token;

            // Passing the token to StartNew means a task cancelled before it starts never runs.
            Task.Factory.StartNew(
                () =>
                {
                    try
                    {
                        // A load cancelled while queued leaves alone the items a newer one has added.
                        if (token.IsCancellationRequested)
                        {
                            return;
                        }

                        // Items are cleared even when the feed is not allowed or not enabled, so a
                        // reload after switching it off empties its view.
                        this.ClearItems?.Invoke(this.connectionId);

                        if (!this.Allowed)
                        {
                            return;
                        }

                        if (!this.Enabled)
                        {
                            return;
                        }

                        // Checked again after clearing, so a load cancelled in between stops
                        // before querying.
                        if (token.IsCancellationRequested)
                        {
                            return;
                        }

                        this.Status = FeedLoadingStaus.Loading;
                        var connection = Core.Instance.Connections[this.connectionId];
                        var parameters = new GetNewsRequestParameters
                        {
                            From = requestsRange.From,
                            To = requestsRange.To,
                            AdditionalParameters = this.FeedSettings,
                            CancellationToken = token,
                        };

                        var allNews = connection.GetNews(
                            parameters);
                        // The token goes with the batch so listeners can tell whether this load
                        // was superseded.
                        this.AddItems.Invoke(allNews, token);
                        this.Status = FeedLoadingStaus.None;
                    }
                    catch (Exception ex)
                    {
                        // Any failure in the load ends with Error status and its message; nothing
                        // is retried.
                        this.Message = ex.Message;
                        this.Status = FeedLoadingStaus.Error;
                        Core.Instance.Loggers.Log(ex);
                    }
                },
                token);
        }

        /// <summary>
        /// Subscribe and Unsubscribe send the same UpdateNews delegate and FeedSettings, so an
        /// unsubscribe undoes the matching subscribe. Failures are logged, not thrown.
        /// </summary>
        private void Subscribe()
        {
            try
            {
                var connection = Core.Instance.Connections[this.connectionId];
                var parameters = new SubscribeNewsRequestParameters
                {
                    AdditionalParameters = this.FeedSettings,
                };
                connection.SubscribeNewsUpdates(
                    parameters,
                    this.UpdateNews);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        private void Unsubscribe()
        {
            try
            {
                var connection = Core.Instance.Connections[this.connectionId];
                var parameters = new SubscribeNewsRequestParameters
                {
                    AdditionalParameters = this.FeedSettings,
                };
                connection.UnsubscribeNewsUpdates(
                    parameters,
                    this.UpdateNews);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Each live article is passed on alone with CancellationToken.None, since it belongs to no
        /// load.
        /// </summary>
        private void UpdateNews(NewsArticle newsArticle)
        {
            this.AddItems.Invoke(
                new NewsArticle[] { newsArticle },
                CancellationToken.None);
        }

        /// <summary>
        /// Stops live updates and cancels any running load.
        /// </summary>
        public void Dispose()
        {
            this.Unsubscribe();

            this.loadNewsCTS?.Cancel();
        }
    }
}
