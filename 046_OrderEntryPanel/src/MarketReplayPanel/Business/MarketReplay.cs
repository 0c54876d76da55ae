/*
 * Runs a market replay session around a backtesting environment that holds the date range, symbols
 * and settings. Start launches a background task that removes the first existing emulator
 * connection and rebuilds the history cache when the environment hash changed or the cache folder
 * is missing. The task then fills the settings of a new emulator connection named "Market Replay"
 * and connects it. Stop cancels that task's token and tears the connection down. Speed changes and
 * single steps reach the connection as custom requests only while it is connected, and progress
 * arrives through a custom-message subscription filtered by connection id.
 */
using EmulatorBasedHelper;
using EmulatorBasedHelper.CustomMessages;
using EmulatorBasedHelper.CustomRequests;
using SimulationEnvironmentControls.Models;
using System.Diagnostics;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace MarketReplayPanel.Business
{
    /// <summary>
    /// Implements its interfaces mostly by forwarding to the private BacktestingEnvironment, adding
    /// change events on top.
    /// </summary>
    internal sealed class MarketReplay : IPlayerParams, ICustomizable, IValidtaeParametrs
    {
        #region Events

        /// <summary>
        /// Raised on every State assignment, including those made inside the task started by Start,
        /// so handlers can run off the caller's thread.
        /// </summary>
        public event Action StateChanged;
        /// <summary>
        /// Raised after AddSymbol and RemoveSymbol and also relayed from the environment's own
        /// SymbolItemsChanged event.
        /// </summary>
        public event Action SymbolItemsChanged;
        /// <summary>
        /// Raised only when From, To, QuoteGenerationStartDateTime or
        /// UseSepareteQuoteGenerationStartDateTime actually changes value.
        /// </summary>
        public event Action RangeChanged;

        #endregion

        #region Fields

        private BacktesterState state;
        /// <summary>
        /// Holds the speed settings even while disconnected, so Start can copy them into the next
        /// connection's settings.
        /// </summary>
        private EmulatorBasedHelper.CustomRequests.SetHistoryPlayerSpeedRequest historyPlayerSpeed;
        /// <summary>
        /// Replaced on each Start; Stop cancels whichever source was created last.
        /// </summary>
        private CancellationTokenSource cancellationTokenSource;
        /// <summary>
        /// Null until the Start task creates it, and set back to null by Stop.
        /// </summary>
        private Connection backTesterConnection;
        /// <summary>
        /// Environment hash from the last cache build; Start rebuilds the cache when the new hash
        /// differs from it or the cache folder is gone.
        /// </summary>
        private int prevBacktestingEnvironmentHash;

        private readonly string baseHistoryCachePath;
        private readonly BacktestingEnvironment backtestingEnvironment;

        #endregion

        #region Properties

        /// <summary>
        /// The setter raises StateChanged even when the new value equals the old one.
        /// </summary>
        public BacktesterState State { get => state; set { state = value; StateChanged?.Invoke(); } }

        /// <summary>
        /// Reset by Start to the replay start time, then replaced by progress messages from the
        /// emulator.
        /// </summary>
        public CustomMessageEmulatorProgress CurrentProgressValue { get; private set; }

        /// <summary>
        /// Each read builds a new array from the environment's items, so adding to or removing from
        /// the array does not affect the environment.
        /// </summary>
        public SymbolItem[] SymbolItems => backtestingEnvironment.SymbolItems.ToArray();

        public SetHistoryPlayerSpeedRequest CurrentHistoryPlayerSpeed
        {
            get => historyPlayerSpeed;
            // The value is always stored; it is forwarded as a fresh copy only to a connected
            // connection, otherwise it takes effect at the next Start.
            set
            {
                historyPlayerSpeed = value;
                if (backTesterConnection == null) { return; }
                if (backTesterConnection.State != ConnectionState.Connected) { return; }
                backTesterConnection.SendCustomRequest(new SetHistoryPlayerSpeedRequest()
                {
                    HistoryPlayerSpeed = historyPlayerSpeed.HistoryPlayerSpeed,
                    Delay = historyPlayerSpeed.Delay,
                    DelayFrequency = historyPlayerSpeed.DelayFrequency
                });
            }
        }
        /// <summary>
        /// The Settings setter changes fields of the stored speed object directly rather than
        /// calling this setter, so those changes reach a live connection only at the next Start.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                // The three speed values are added as hidden integer items so they are saved with
                // the settings and can be read back by the setter; the delay is stored in whole
                // milliseconds, e.g. 150.7 ms becomes 150.
                var items = new List<SettingItem>(backtestingEnvironment.Settings)
                {
                    new SettingItemInteger("HistoryPlayerSpeedType", (int)CurrentHistoryPlayerSpeed.HistoryPlayerSpeed) { VisibilityMode = VisibilityMode.Hide },
                    new SettingItemInteger("HistoryPlayerSpeedDelay", (int)CurrentHistoryPlayerSpeed.Delay.TotalMilliseconds) { VisibilityMode = VisibilityMode.Hide },
                    new SettingItemInteger("HistoryPlayerSpeedDelayFrequency", CurrentHistoryPlayerSpeed.DelayFrequency) { VisibilityMode = VisibilityMode.Hide },
                };

                // Only the InitialBalance and ModellingSchema items are put into the General
                // group; the rest keep their own grouping.
                var generalGroup = new SettingItemVisualGroup(CoreLoc._("General"));
                items.ApplyVisualGroup(generalGroup, "InitialBalance");
                items.ApplyVisualGroup(generalGroup, "ModellingSchema");
                return items;
            }
            set
            {
                // The whole list, including the three hidden speed items, is handed to the
                // environment before the speed values are read out.
                backtestingEnvironment.Settings = value;
                if (value.GetItemByName("HistoryPlayerSpeedType") is SettingItemInteger historyPlayerSpeedType)
                {
                    // The integer stored by the getter is cast back to the enum, reversing the
                    // getter's cast.
                    CurrentHistoryPlayerSpeed.HistoryPlayerSpeed = (HistoryPlayerSpeed)(int)historyPlayerSpeedType.Value;
                }
                if (value.GetItemByName("HistoryPlayerSpeedDelay") is SettingItemInteger historyPlayerSpeedDelay)
                {
                    // Restores the delay from milliseconds, e.g. a stored 150 gives a 150 ms
                    // TimeSpan.
                    CurrentHistoryPlayerSpeed.Delay = TimeSpan.FromMilliseconds((int)historyPlayerSpeedDelay.Value);
                }
                if (value.GetItemByName("HistoryPlayerSpeedDelayFrequency") is SettingItemInteger historyPlayerSpeedDelayFrequency)
                {
                    CurrentHistoryPlayerSpeed.DelayFrequency = (int)historyPlayerSpeedDelayFrequency.Value;
                }
            }
        }

        public string StateDetails { get; private set; }

        /// <summary>
        /// Reports 0 when no connection exists.
        /// </summary>
        public int QueueDepth => backTesterConnection?.MessagesQueueDepth ?? 0;

        #endregion

        public MarketReplay()
        {
            baseHistoryCachePath = Path.Combine(Const.TEMP_PATH, "Market Replay", "SourceHistory");
            backtestingEnvironment = new BacktestingEnvironment
            {
                UseMultiAccounts = true
            };

            // Defaults to Timer mode with a 150 ms delay; DelayFrequency keeps its type's default.
            historyPlayerSpeed = new SetHistoryPlayerSpeedRequest()
            {
                HistoryPlayerSpeed = HistoryPlayerSpeed.Timer,
                Delay = TimeSpan.FromMilliseconds(150)
            };

            // OnReciveCustomMessage receives the two listed message kinds and drops any whose
            // connection id is not "Market Replay".
            Core.Instance.SubscribeToCustomMessages(OnReciveCustomMessage, 667, 666);
            backtestingEnvironment.SymbolItemsChanged += BacktestingEnvironment_SymbolItemsChanged;
        }

        public void Populate()
        {
            // Rebinds each item's symbol to the instance Core returns for the same symbol info;
            // items without a symbol are left unchanged.
            foreach (var symbolItem in SymbolItems)
            {
                if (symbolItem.Symbol != null)
                {
                    symbolItem.Symbol = Core.Instance.GetSymbol(symbolItem.Symbol.CreateInfo());
                }
            }
        }

        #region Public methods

        public void Start()
        {
            // Start returns immediately; all work runs in the task below and its outcome is
            // reported only through State.
            cancellationTokenSource = new CancellationTokenSource();
            var token = cancellationTokenSource.Token;
            Task.Factory.StartNew(() =>
            {
                try
                {
                    // Only the first emulator connection found is disconnected and removed before
                    // the new one is made.
                    var connection = (Core.Instance.Connections.All.FirstOrDefault(it => it.Type == ConnectionType.Emulator));
                    if (connection != null)
                    {
                        Core.Instance.Loggers.Log($"Market Replay :: Stop old simulator : VendorName = {connection.VendorName}");
                        connection.Disconnect();
                        Core.Instance.Connections.RemoveConnection(connection);
                    }

                    // The start time is QuoteGenerationStartDateTime when the separate flag is
                    // set, otherwise From; the same rule is applied to the connection setting
                    // further down.
                    CurrentProgressValue = new CustomMessageEmulatorProgress
                    {
                        LastQuoteTime = backtestingEnvironment.UseSepareteQuoteGenerationStartDateTime ? backtestingEnvironment.QuoteGenerationStartDateTime : backtestingEnvironment.From
                    };
                    State = BacktesterState.Caching;

                    var hash = backtestingEnvironment.CalculateHashForHistoryCache();
                    // For example, calling Start twice with an unchanged environment and the cache
                    // folder still on disk skips caching on the second call.
                    if (prevBacktestingEnvironmentHash != hash || !Directory.Exists(baseHistoryCachePath))
                    {
                        StateDetails = "Clear cache";
                        ClearHistoryCache();
                        var progress = new Progress<string>(pr => StateDetails = pr);
                        MarketReplayUtils.CacheHistorySingleFile(SymbolItems.OfType<SymboltemMarketReplay>(), baseHistoryCachePath, backtestingEnvironment.From, backtestingEnvironment.To, token, progress);
                        // A cancelled caching run leaves a partial cache, so it is deleted; the
                        // hash is still recorded, but the missing folder forces a rebuild on the
                        // next Start.
                        if (token.IsCancellationRequested)
                        {
                            ClearHistoryCache();
                        }

                        prevBacktestingEnvironmentHash = hash;
                    }

                    StateDetails = string.Empty;
                    // Cancellation surfaces as OperationCanceledException, which the catch below
                    // turns into the Stopped state.
                    token.ThrowIfCancellationRequested();

                    Core.Instance.Loggers.Log("Market Replay :: Create connection");
                    // The name "Market Replay" matches the connection id that
                    // OnReciveCustomMessage accepts.
                    var connectionInfo = Core.Instance.Connections.CreateTechnicalConnectionInfo("Market Replay", "Market Replay", "Market Replay");
                    backTesterConnection = Core.Instance.Connections.CreateConnection(connectionInfo);
                    backTesterConnection.Type = ConnectionType.Emulator;

                    var connectionSettings = backTesterConnection.Settings;
                    Core.Instance.Loggers.Log("Market Replay :: Prepare parameters");
                    // Each connection setting is filled only if it exists with the expected item
                    // type; a missing or differently typed item is skipped without error.
                    if (connectionSettings.GetItemByName("TimerChange") is SettingItemInteger timerTime)
                    {
                        timerTime.Value = 0;
                    }
                    if (connectionSettings.GetItemByName("fromDateTime") is SettingItemDateTime fromDateTime)
                    {
                        fromDateTime.Value = backtestingEnvironment.From;
                    }
                    if (connectionSettings.GetItemByName("toDateTime") is SettingItemDateTime toDateTime)
                    {
                        toDateTime.Value = backtestingEnvironment.To;
                    }
                    if (connectionSettings.GetItemByName("quoteGenerationStartDateTime") is SettingItemDateTime quoteGenerationStartDateTime)
                    {
                        quoteGenerationStartDateTime.Value = backtestingEnvironment.UseSepareteQuoteGenerationStartDateTime
                                                             ? backtestingEnvironment.QuoteGenerationStartDateTime
                                                             : backtestingEnvironment.From;
                    }
                    if (connectionSettings.GetItemByName("HistoryPlayerSpeed") is SettingItemObject historyPlayerSpeed)
                    {
                        // The speed mode, delay and delay frequency are copied into the
                        // connection settings.
                        historyPlayerSpeed.Value = new SetHistoryPlayerSpeedRequest()
                        {
                            HistoryPlayerSpeed = CurrentHistoryPlayerSpeed.HistoryPlayerSpeed,
                            Delay = CurrentHistoryPlayerSpeed.Delay,
                            DelayFrequency = CurrentHistoryPlayerSpeed.DelayFrequency
                        };
                    }
                    if (connectionSettings.GetItemByName("SymbolParams") is SettingItemObject symbolAdditionalParameters)
                    {
                        // Only items that have a symbol and are SymboltemMarketReplay are sent;
                        // fee and clearing settings are passed as new objects built from each
                        // item's values.
                        symbolAdditionalParameters.Value = SymbolItems
                            .Where(item => item.Symbol != null)
                            .OfType<SymboltemMarketReplay>()
                            .Select(item => new SymbolAdditionalParametersParameters
                            {
                                UniqueId = item.UniqueId,
                                Fee = new FeeCalculationSettings(item.Fee),
                                ClearingParameters = new ClearingParameters(item.ClearingParameters)
                            }).ToList();
                    }
                    token.ThrowIfCancellationRequested();

                    Core.Instance.Loggers.Log("Market Replay :: Prepare snapshot");
                    // The snapshot takes every symbol item, the initial balance converted to
                    // double, and the account count.
                    var snapshot = SnapshotUtils.PrepareSnapshot(SymbolItems, (double)backtestingEnvironment.InitialBalance, backtestingEnvironment.AccountsCount);
                    if (connectionSettings.GetItemByName("SnapshotStream") is SettingItemObject snapShotStream)
                    {
                        snapShotStream.Value = snapshot;
                    }
                    if (connectionSettings.GetItemByName("quotesCachePath") is SettingItemString quotesCachePath)
                    {
                        // Points the emulator at the file the cache step wrote, e.g. a
                        // "CacheHistorySingleFile.bin" file inside the cache folder.
                        quotesCachePath.Value = Path.Combine(baseHistoryCachePath, $"{nameof(MarketReplayUtils.CacheHistorySingleFile)}.bin");
                    }
                    token.ThrowIfCancellationRequested();

                    // Assigning the edited settings back applies the changed item values to the
                    // connection before it connects.
                    backTesterConnection.Settings = connectionSettings;
                    Core.Instance.Loggers.Log("Market Replay :: BackTesterConnection connect");
                    backTesterConnection.Connect();
                    // A cancel requested while connecting ends in Stopped instead of Running.
                    token.ThrowIfCancellationRequested();

                    State = BacktesterState.Running;
                }
                catch (OperationCanceledException)
                {
                    State = BacktesterState.Stopped;
                }
                catch (Exception exception)
                {
                    // Any other failure is logged and also ends in the Stopped state.
                    Core.Instance.Loggers.Log(exception);
                    State = BacktesterState.Stopped;
                }
            }, token);
        }

        public void Stop()
        {
            // Cancelling stops a Start task at its next token check; the connection is then
            // disconnected if needed, removed and cleared.
            cancellationTokenSource?.Cancel();
            if (backTesterConnection != null)
            {
                if (backTesterConnection.State != ConnectionState.Disconnected)
                {
                    backTesterConnection.Disconnect();
                }
                Core.Instance.Connections.RemoveConnection(backTesterConnection);
                backTesterConnection = null;
            }
            State = BacktesterState.Stopped;
        }

        public Symbol GetSimulatedSymbolByOriginal(SymbolItem symbolItem)
        {
            // Returns null unless the replay is running with a connected connection; otherwise the
            // simulated symbol is found by matching its Id to the item's UniqueId.
            if (State != BacktesterState.Running || backTesterConnection.State != ConnectionState.Connected)
            {
                return null;
            }
            if (backTesterConnection.State != ConnectionState.Connected)
            {
                return null;
            }
            return backTesterConnection.BusinessObjects.Symbols.FirstOrDefault(x => x.Id == symbolItem.UniqueId);
        }

        public void MakeStep()
        {
            // Does nothing when there is no connected connection, so a step request is never
            // queued for later.
            if (backTesterConnection == null) { return; }
            if (backTesterConnection.State != ConnectionState.Connected) { return; }
            backTesterConnection.SendCustomRequest(new HistoryPlayerStepRequest());
        }

        #endregion

        #region Private methods

        private void OnReciveCustomMessage(CustomMessage customMessage)
        {
            // Messages from any other connection are ignored.
            if (customMessage.ConnectionId != "Market Replay")
            {
                return;
            }

            // Progress messages replace the current value as a whole.
            if (customMessage is CustomMessageEmulatorProgress emulatorProgress)
            {
                CurrentProgressValue = emulatorProgress;
                return;
            }

            if (customMessage is CustomMessageAllQuotesHaveBeenSent)
            {
                // Once all quotes are sent, progress is set to the end of the range so the last
                // quote time equals To.
                CurrentProgressValue = new CustomMessageEmulatorProgress
                {
                    LastQuoteTime = backtestingEnvironment.To,
                };
                return;
            }
        }

        private void ClearHistoryCache()
        {
            var stopwatch = Stopwatch.StartNew();
            var cleaningTimeout = TimeSpan.FromMinutes(3);
            // Deletion is retried until the folder is gone or three minutes pass; each failure is
            // logged after a one-second blocking pause, and the method returns without an
            // exception even if the folder remains.
            while (Directory.Exists(baseHistoryCachePath) && stopwatch.Elapsed < cleaningTimeout)
            {
                try { Directory.Delete(baseHistoryCachePath, true); }
                catch (Exception ex)
                {
                    Task.Delay(TimeSpan.FromSeconds(1)).Wait();
                    Core.Instance.Loggers.Log(ex);
                }
            }
            stopwatch.Stop();
        }

        /// <summary>
        /// Relays the environment's change notification to this class's SymbolItemsChanged
        /// subscribers.
        /// </summary>
        private void BacktestingEnvironment_SymbolItemsChanged()
        {
            SymbolItemsChanged?.Invoke();
        }

        #endregion

        #region Adapters

        public SymbolItem AddSymbol()
        {
            // The event is raised after the environment has added the symbol, so handlers already
            // see it in SymbolItems.
            var symbol = backtestingEnvironment.AddSymbol();
            SymbolItemsChanged?.Invoke();
            return symbol;
        }
        public void RemoveSymbol(SymbolItem symboltem)
        {
            // Raised after removal, so handlers no longer see the item in SymbolItems.
            backtestingEnvironment.RemoveSymbol(symboltem);
            SymbolItemsChanged?.Invoke();
        }
        /// <summary>
        /// Validation is left entirely to the environment, which also fills the error text.
        /// </summary>
        public bool IsValidParameters(out string error)
        {
            return backtestingEnvironment.IsValidParameters(out error);
        }

        public DateTime From
        {
            get => backtestingEnvironment.From;
            set
            {
                // Equal values return early, so assigning the same date raises no RangeChanged;
                // To, QuoteGenerationStartDateTime and the flag below follow the same rule.
                if (backtestingEnvironment.From == value) { return; }

                backtestingEnvironment.From = value;
                RangeChanged?.Invoke();
            }
        }
        public DateTime To
        {
            get => backtestingEnvironment.To;
            set
            {
                if (backtestingEnvironment.To == value) { return; }

                backtestingEnvironment.To = value;
                RangeChanged?.Invoke();
            }
        }
        public DateTime QuoteGenerationStartDateTime
        {
            get => backtestingEnvironment.QuoteGenerationStartDateTime;
            set
            {
                if (backtestingEnvironment.QuoteGenerationStartDateTime == value) { return; }

                backtestingEnvironment.QuoteGenerationStartDateTime = value;
                RangeChanged?.Invoke();
            }
        }
        public bool UseSepareteQuoteGenerationStartDateTime
        {
            get => backtestingEnvironment.UseSepareteQuoteGenerationStartDateTime;
            set
            {
                if (backtestingEnvironment.UseSepareteQuoteGenerationStartDateTime == value) { return; }

                backtestingEnvironment.UseSepareteQuoteGenerationStartDateTime = value;
                RangeChanged?.Invoke();
            }
        }

        #endregion
    }
}
