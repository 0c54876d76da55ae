/*
 * Watches open positions once a second and raises P/L alerts by sending a command that opens
 * "ZalvimexPLAlertPlugin" with message items. Each tick RecalculatePnlCache rebuilds a snapshot
 * per position (current and previous P/L, the time it was first seen or last changed); then
 * AsyncTimer reloads the alert and time-in-trade settings when missing or every fifth tick, fires
 * P/L alerts on target crossings and time-in-trade alerts once a position has been held long
 * enough. A fired item stays in TriggeredAlertsCache, which blocks it from firing again until the
 * message's flatten or cancel handler removes it. Initialize subscribes to PositionAdded; the
 * timer starts in the constructor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;

namespace TorbeNia
{
    internal class ZalvimexPLAlertManager
    {
        /// <summary>
        /// Counted in timer ticks: with AllowAutoUpdate the settings are re-read on every fifth
        /// tick that has cached positions.
        /// </summary>
        private const int ALERT_CONTAINER_PERIOD_UPDATE = 5;
        private readonly Timer asyncTimer;
        /// <summary>
        /// Incremented only while PnlCache is not empty and AllowAutoUpdate is true, and reset to 0
        /// whenever a settings container is read.
        /// </summary>
        private long updateCounter;

        public PnlAlertsContainer AlertsContainer { get; internal set; }
        public TimeInTradeContainer TimeInTradeContainer { get; internal set; }
        /// <summary>
        /// Items shown to the user and not yet answered; an item in it is skipped by both alert
        /// loops.
        /// </summary>
        public List<ITriggerItem> TriggeredAlertsCache { get; private set; }
        /// <summary>
        /// Keyed by the composite position id; holds time-in-trade items the user chose to continue
        /// for that exact position, so they do not fire for it again.
        /// </summary>
        public Dictionary<string, IList<ITriggerItem>> TriggedTimeTradeAlertsForPosition { get; private set; }
        /// <summary>
        /// Keyed by Position.Id and replaced as a whole on each recalculation.
        /// </summary>
        public Dictionary<string, PositionPnlCacheItem> PnlCache { get; private set; }
        public bool AllowAutoUpdate { get; set; }

        #region Singleton
        static ZalvimexPLAlertManager instance;
        /// <summary>
        /// Creates the shared instance on first read; the public constructor can still create other
        /// instances, and each one starts its own timer.
        /// </summary>
        public static ZalvimexPLAlertManager Instance => instance ??= new ZalvimexPLAlertManager();

        /// <summary>
        /// Taken only by Instance_PositionAdded and RecalculatePnlCache.
        /// </summary>
        object lockKey = new object();
        #endregion



        public ZalvimexPLAlertManager()
        {
            PnlCache = new Dictionary<string, PositionPnlCacheItem>();
            TriggedTimeTradeAlertsForPosition = new Dictionary<string, IList<ITriggerItem>>();
            TriggeredAlertsCache = new List<ITriggerItem>();
            AllowAutoUpdate = true;
            updateCounter = default;
            // A due time of zero runs the first tick at once, before Initialize may have been
            // called, and then every 1000 ms.
            asyncTimer = new Timer(AsyncTimer, null, TimeSpan.Zero, TimeSpan.FromMilliseconds(1000));
        }

      

        internal void Initialize()
        {
            // GetInfo may be read more than once; the handler stays subscribed once.
            Core.Instance.PositionAdded -= Instance_PositionAdded;
            Core.Instance.PositionAdded += Instance_PositionAdded;
        }

        /// <summary>
        /// When a position with a known Id comes in with a different symbol, account, open price or
        /// quantity, its timing clock restarts, so time in trade is measured from that change.
        /// </summary>
        private void Instance_PositionAdded(Position obj)
        {
            lock (lockKey)
            {
                if (PnlCache.ContainsKey(obj.Id))
                {
                    PositionPnlCacheItem cacheItem = PnlCache[obj.Id];
                    if (GeneratePositionUniqueId(obj) != cacheItem.UniquieId)
                    {
                        cacheItem.LastUpdatedTime = Core.Instance.TimeUtils.DateTimeUtcNow;
                    }
                }
            }
        }

        private void AsyncTimer(object state)
        {
            // The fresh snapshot is built first so every alert below compares against this tick's
            // P/L.
            RecalculatePnlCache();

            if (PnlCache.Count > 0)
            {
                // Example: counter 0, AllowAutoUpdate true: ticks 1 to 4 give false, tick 5 gives
                // true and both containers are re-read; with AllowAutoUpdate false a container is
                // read only while it is null.
                bool updateSettings = AllowAutoUpdate ? ++updateCounter >= ALERT_CONTAINER_PERIOD_UPDATE : false;
                if (AlertsContainer == null || updateSettings)
                {
                    // If the setting is not a PnlAlertsContainer the previous container is kept,
                    // yet the counter is still reset.
                    if (Application.Instance.Settings.GetSettingValue("pnlAlerts") is PnlAlertsContainer pnlAlertsContainer)
                    {
                        AlertsContainer = pnlAlertsContainer;
                    }
                    updateCounter = 0;
                }

                if (TimeInTradeContainer == null || updateSettings)
                {
                    if (Application.Instance.Settings.GetSettingValue("timeInTrade") is TimeInTradeContainer timeInTrade)
                    {
                        TimeInTradeContainer = timeInTrade;
                    }
                    updateCounter = 0;
                }

                if (AlertsContainer is not null && AlertsContainer.PnlAlerts is not null)
                {
                    foreach (PnlAlertItem alertItem in AlertsContainer.PnlAlerts)
                    {
                        // Only checked items with a symbol that are not waiting for an answer are
                        // tested.
                        if (alertItem.IsChecked && alertItem.Symbol is not null && !TriggeredAlertsCache.Contains(alertItem))
                        {
                            // A Fake symbol is swapped for the one Core resolves from its info,
                            // and the result is kept on the item for the IsSameAs test.
                            if(alertItem.Symbol.State == BusinessObjectState.Fake)
                            {
                                alertItem.Symbol = Core.Instance.GetSymbol(info: alertItem.Symbol.CreateInfo());
                            }

                            // The loop does not stop at the first match, so several positions in
                            // the same symbol can each raise their own message in one tick.
                            foreach (PositionPnlCacheItem positionPnl in PnlCache.Values)
                            {
                                if (alertItem.Symbol.IsSameAs(positionPnl.Position.Symbol))
                                {
                                    bool isTriggered = false;

                                    // A positive target fires on an upward crossing: with target
                                    // 100, PrevPnl 95 and CurrentPnl 102 it fires, but PrevPnl 100
                                    // and CurrentPnl 105 does not; a negative target fires on a
                                    // downward crossing, such as -40 to -55 for -50; a target of 0
                                    // never fires.
                                    if (alertItem.TargetValue > 0)
                                    {
                                        if (positionPnl.PrevPnl < alertItem.TargetValue && alertItem.TargetValue <= positionPnl.CurrentPnl)
                                            isTriggered = true;
                                    }
                                    else if (alertItem.TargetValue < 0)
                                    {
                                        if (positionPnl.PrevPnl > alertItem.TargetValue && alertItem.TargetValue >= positionPnl.CurrentPnl)
                                            isTriggered = true;
                                    }

                                    if (isTriggered)
                                    {
                                        if (alertItem.Symbol.State == BusinessObjectState.Fake)
                                        {
                                            alertItem.Symbol = Core.Instance.GetSymbol(info: alertItem.Symbol.CreateInfo());
                                        }

                                        // The alert is marked pending, unchecked and saved back to
                                        // settings, so it stays disabled after a restart until the
                                        // user checks it again.
                                        TriggeredAlertsCache.Add(alertItem);
                                        alertItem.IsChecked = false;
                                        Application.Instance.Settings.SetSettingValue("pnlAlerts", AlertsContainer);

                                        ZalvimexPLAlertMessageItem alertMessageItem = new()
                                        {
                                            Text = $"Your Alert target of ${alertItem.Symbol?.QuotingCurrency?.FormatPrice(alertItem.TargetValue)} has been reached and will now be disabled. Please reactivate your alert if a new P/L target is required.",
                                            OnCancelHandler = () => OnCancelHandler(alertItem),
                                            OnFlattenHandler = () => OnFlattenHandler(alertItem, positionPnl.Position.Account)
                                        };

                                        // Each fired alert is sent in its own plugin command.
                                        CallZalvimexPLAlertPlugin(new ZalvimexPLAlertMessageItem[] { alertMessageItem });
                                    }
                                }
                            }
                        }
                    }
                }


                if (TimeInTradeContainer is not null && TimeInTradeContainer.TimeInTradeItems is not null)
                {
                    foreach (var timeInTrade in TimeInTradeContainer.TimeInTradeItems)
                    {
                        if (timeInTrade.IsChecked && timeInTrade.Symbol is not null && !TriggeredAlertsCache.Contains(timeInTrade))
                        {
                            if (timeInTrade.Symbol.State == BusinessObjectState.Fake)
                            {
                                timeInTrade.Symbol = Core.Instance.GetSymbol(info: timeInTrade.Symbol.CreateInfo());
                            }

                            foreach (PositionPnlCacheItem positionPnl in PnlCache.Values)
                            {
                                if (timeInTrade.Symbol.IsSameAs(positionPnl.Position.Symbol))
                                {
                                    // Skips an item the user already continued for this exact
                                    // position id.
                                    if (!TriggedTimeTradeAlertsForPosition.ContainsKey(positionPnl.UniquieId) ||
                                        !TriggedTimeTradeAlertsForPosition[positionPnl.UniquieId].Contains(timeInTrade))
                                    {
                                        // Time is counted from the later of the item's activation
                                        // and the position's last change; example: activated 120 s
                                        // after the position changed, with TimeInSeconds 300, it
                                        // fires 420 s after the change.
                                        var timeSpan = timeInTrade.ActivatedTime.Ticks > positionPnl.LastUpdatedTime.Ticks ? Core.Instance.TimeUtils.DateTimeUtcNow -
                                                       timeInTrade.ActivatedTime : Core.Instance.TimeUtils.DateTimeUtcNow -
                                                       positionPnl.LastUpdatedTime;

                                        if (timeSpan.TotalSeconds >= timeInTrade.TimeInSeconds)
                                        {
                                            bool plDirection = false;

                                            // A P/L of exactly 0 passes only the All direction;
                                            // any other enum value leaves the flag false.
                                            switch (timeInTrade.PLDirection)
                                            {
                                                case TimeInTradePlDirection.All:
                                                    plDirection = true;
                                                    break;
                                                case TimeInTradePlDirection.Positive:
                                                    plDirection = positionPnl.CurrentPnl > 0;
                                                    break;
                                                case TimeInTradePlDirection.Negative:
                                                    plDirection = positionPnl.CurrentPnl < 0;
                                                    break;
                                            }

                                            if (plDirection)
                                            {
                                                // Unlike P/L alerts, the item stays checked, so
                                                // after a flatten or a continue on another position
                                                // it can fire again.
                                                TriggeredAlertsCache.Add(timeInTrade);

                                                Application.Instance.Settings.SetSettingValue("timeInTrade", TimeInTradeContainer);

                                                var alertMessageItem = new ZalvimexPLAlertMessageItem()
                                                {
                                                    Text = "Would you like to Flatten the position, cancel the orders or let the trade continue for " + timeInTrade.Symbol.Name + "?",
                                                    OnCancelHandler = () =>
                                                                       {
                                                                           // Continue clears the pending flag but records the
                                                                           // item against this position id, so it fires again
                                                                           // only if the position changes shape.
                                                                           OnCancelHandler(timeInTrade);
                                                                           if (!TriggedTimeTradeAlertsForPosition.ContainsKey(positionPnl.UniquieId))
                                                                           {
                                                                               TriggedTimeTradeAlertsForPosition[positionPnl.UniquieId] = new List<ITriggerItem>();
                                                                           }
                                                                           TriggedTimeTradeAlertsForPosition[positionPnl.UniquieId].Add(timeInTrade);
                                                                       },
                                                    OnFlattenHandler = () => OnFlattenHandler(timeInTrade, positionPnl.Position.Account),
                                                    CustomCancelButtonText = loc.key("Continue")
                                                };
                                                CallZalvimexPLAlertPlugin(new ZalvimexPLAlertMessageItem[] { alertMessageItem });
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// A Fake account is first replaced by the account Core resolves from its info.
        /// </summary>
        private void OnFlattenHandler(ITriggerItem alertItem, Account account)
        {
            if (account.State == BusinessObjectState.Fake)
            {
                account = Core.Instance.GetAccount(info: account.CreateInfo());
            }

            // The flatten request runs on a background task and is not awaited; its result is not
            // checked.
            Task.Run(() =>
            {
                return Core.Instance.AdvancedTradingOperations.Flatten(alertItem.Symbol, account, nameof(ZalvimexPLAlertManager));
            });

            // The pending mark is cleared at once, without waiting for the flatten to finish.
            TriggeredAlertsCache?.Remove(alertItem);
        }

        private void OnCancelHandler(ITriggerItem alertItem)
        {
            TriggeredAlertsCache?.Remove(alertItem);
        }

        /// <summary>
        /// Builds new dictionaries from Core.Instance.Positions and swaps them in under the lock,
        /// so positions that have gone drop out of both caches on this tick.
        /// </summary>
        private void RecalculatePnlCache()
        {
            lock (lockKey)
            {
                Dictionary<string, PositionPnlCacheItem> pnlCacheTemp = new();
                Dictionary<string, IList<ITriggerItem>> triggedTimeTradeAlertsForPositionTemp = new();

                foreach (Position position in Core.Instance.Positions)
                {
                    // Positions sharing an Id share one cache item, and the last one listed wins.
                    if (!pnlCacheTemp.ContainsKey(position.Id))
                        pnlCacheTemp[position.Id] = new PositionPnlCacheItem();

                    PositionPnlCacheItem pnlCacheItem = pnlCacheTemp[position.Id];

                    pnlCacheItem.Position = position;
                    pnlCacheItem.UniquieId = GeneratePositionUniqueId(position);

                    // NetPnL is preferred and GrossPnL is the fallback, each rounded to its asset
                    // precision; if both are null or NaN, CurrentPnl keeps its default value.
                    if (position.NetPnL is not null && !double.IsNaN(position.NetPnL.Value))
                        pnlCacheItem.CurrentPnl = Math.Round(position.NetPnL.Value, position.NetPnL.Asset.Precision);
                    else if (position.GrossPnL is not null && !double.IsNaN(position.GrossPnL.Value))
                        pnlCacheItem.CurrentPnl = Math.Round(position.GrossPnL.Value, position.GrossPnL.Asset.Precision);

                    if (PnlCache.ContainsKey(position.Id))
                    {
                        PositionPnlCacheItem posCacheItemOld = PnlCache[position.Id];

                        // PrevPnl keeps the last distinct value, so with precision 2 a move from
                        // 10.004 to 10.001 rounds to 10.00 both times and does not shift it.
                        if (posCacheItemOld.CurrentPnl != pnlCacheItem.CurrentPnl)
                            pnlCacheItem.PrevPnl = posCacheItemOld.CurrentPnl;
                        else pnlCacheItem.PrevPnl = posCacheItemOld.PrevPnl;

                        // The new item starts with a default time, so the old time, including any
                        // restart made by Instance_PositionAdded, is carried forward.
                        if (pnlCacheItem.LastUpdatedTime.Ticks != posCacheItemOld.LastUpdatedTime.Ticks)
                        {
                            pnlCacheItem.LastUpdatedTime = posCacheItemOld.LastUpdatedTime;
                        }
                    }
                    else
                    {
                        // A position seen for the first time starts its time-in-trade clock now.
                        pnlCacheItem.LastUpdatedTime = Core.Instance.TimeUtils.DateTimeUtcNow;
                    }

                    // Continued items survive only while their position id still exists and while
                    // the item is still in the current time-in-trade settings; with no settings
                    // loaded the entry is kept empty.
                    if (TriggedTimeTradeAlertsForPosition.ContainsKey(pnlCacheItem.UniquieId))
                    {
                        triggedTimeTradeAlertsForPositionTemp[pnlCacheItem.UniquieId] = new List<ITriggerItem>();

                        if (TimeInTradeContainer is not null)
                        {
                            foreach (var alert in TriggedTimeTradeAlertsForPosition[pnlCacheItem.UniquieId])
                            {
                                if (TimeInTradeContainer.TimeInTradeItems.Contains(alert))
                                {
                                    triggedTimeTradeAlertsForPositionTemp[pnlCacheItem.UniquieId].Add(alert);
                                }
                            }
                        }
                    }
                }

                PnlCache = pnlCacheTemp;
                TriggedTimeTradeAlertsForPosition = triggedTimeTradeAlertsForPositionTemp;
            }
        }

        /// <summary>
        /// Joins id, symbol, account, open price and quantity, so a change in price or quantity
        /// gives a new id and ends earlier continue records for that position.
        /// </summary>
        private string GeneratePositionUniqueId(Position p) => $"{p.Id}_{p.Symbol.Id}_{p.Account.Id}_{p.OpenPrice}_{p.Quantity}";

        private void CallZalvimexPLAlertPlugin(params ZalvimexPLAlertMessageItem[] messageItems)
        {
            // All messages go under one parameter key, "ZalvimexPLAlertMessageItem".
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "ZalvimexPLAlertPlugin",
                Parameters = new PluginParameters().Add("ZalvimexPLAlertMessageItem", messageItems)
            });
        }
    }
}
