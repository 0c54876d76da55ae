/*
 * Runs one backtest or optimization pass of a strategy through a technical "ConsoleConnectVendor"
 * connection and relays what it reports to the panel through the public delegates. Start caches
 * the quote history, then fills the connection settings from the backtest result, the interaction
 * options and the snapshot, and connects. Incoming custom messages for that connection update the
 * progress fields, logs, metrics, result data and state. Stop cancels any caching, snapshots
 * results unless optimizing, tears the connection down, frees the history cache, unsubscribes from
 * custom messages and raises ReplaceInteraction. The state checks mean Start acts only on a result
 * in Preparing, and Stop only on one in Processing or Finished.
 */
using EmulatorBasedHelper.CustomMessages;
using EmulatorBasedHelper.CustomRequests;
using ConsoleStartup;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils;
using BacktestOptimizePanel.Model;
using SimulationEnvironmentControls.Models;
//using SimulationEnvironmentControls.Utils;
using System.Linq;
using System.IO;
using System;
using System.Threading;
using EmulatorBasedHelper;

namespace BacktestOptimizePanel
{
    internal sealed class BacktestingInteraction : BacktestingResultInteractionBase
    {
        /// <summary>
        /// A single static instance is shared by every interaction, so cached history is keyed by
        /// the result's metadata id and environment, and both Stop and the all-quotes-sent handler
        /// release it with Free.
        /// </summary>
        private static readonly HistoryCacheService historyCacheService;

        public Action ProgressUpdated;
        public Action<LoggerEvent> NewLog;
        public Action<List<StrategyMetric>> MetricsUpdated;
        public Action<SnapshotData> SetBacktestingResultData;
        public Action<BacktestingState> SetBacktestingResultSate;
        public Action ReplaceInteraction;

        /// <summary>
        /// Holds a fraction from 0 to 1, not a percent: a quote at 11:00 in a 10:00–12:00 range
        /// gives 0.5.
        /// </summary>
        private float currentProgressValue = 0;
        private DateTime currentProgressValueDate = DateTime.MinValue;

        public override float CurrentProgressValuePercent => currentProgressValue;

        public override DateTime CurrentProgressValueDate => currentProgressValueDate;
        public override bool IsVisualizationActive => currentBacktesterConnection != null;

        private bool isOptimization = false;
        /// <summary>
        /// Exists only between Start and Stop, so that Stop can abort a history caching that is
        /// still running.
        /// </summary>
        private CancellationTokenSource cacheHistoryCts = null;
        private readonly ConsoleStartupOptions existedConsoleProcessInfo;
        private readonly SnapshotData snapshotData;

        static BacktestingInteraction()
        {
            historyCacheService = new HistoryCacheService();
        }

        public BacktestingInteraction(
            BacktestResult backtestResult, 
            BactestingIteractionOptions bactestingIteractionOptions,
            ConsoleStartupOptions existedConsoleProcessInfo, 
            SnapshotData snapshotData)
            :
            base(backtestResult)
        {
            // The subscription is global to Core, so the handler drops messages from other
            // connections; Stop removes it with the same message ids.
            Core.Instance.SubscribeToCustomMessages(OnReciveCustomMessage, ConsoleTransportProtocol.BacktestingResultCustormMessage.MESSAGE_ID, ConsoleTransportProtocol.StrategyMetricsCustomMessage.MESSAGE_ID, ConsoleTransportProtocol.StrategyLogCustomMessage.MESSAGE_ID, CustomMessageEmulatorProgress.MESSAGE_ID, CustomMessageAllQuotesHaveBeenSent.MESSAGE_ID);
            this.bactestingIteractionOptions = bactestingIteractionOptions;
            this.existedConsoleProcessInfo = existedConsoleProcessInfo;
            this.snapshotData = snapshotData;
        }

        public override void Start()
        {
            // Start works only once, from Preparing; any later call returns without doing
            // anything.
            if (backtestResult.State != BacktestingState.Preparing) return;

            SetBacktestingResultSate?.Invoke(BacktestingState.Processing);
            // A non-empty optimization id marks an optimization pass, which skips the result
            // snapshot both on completion and in Stop.
            isOptimization = !string.IsNullOrEmpty(backtestResult.Metadata.OptimizationId);

            try
            {
                cacheHistoryCts = new CancellationTokenSource();
                var cancellationToken = cacheHistoryCts.Token;

                // Relays the caching progress texts as Information log events stamped with the
                // current UTC time.
                Progress<string> progress = new Progress<string>(pr => NewLog?.Invoke(new LoggerEvent()
                {
                    Date = Core.Instance.TimeUtils.DateTimeUtcNow,
                    Event = pr,
                    Type = LoggingLevel.Information
                }));

                // Runs before the connection is created and returns the folder that holds the
                // cached quotes file used below.
                string folderPath = historyCacheService.CacheHistory(backtestResult.Metadata.Id, backtestResult.backtestingEnvironment, cancellationToken, progress);
                // If Stop ran during caching it cancelled the token, so returning here avoids
                // creating a connection that nothing would clean up.
                if (cancellationToken.IsCancellationRequested) return;

                var connectionInfo = Core.Instance.Connections.CreateTechnicalConnectionInfo($"{backtestResult.StrategyInfo.Name} backtesting", "ConsoleConnectVendor", backtestResult.Metadata.Id);
                var connection = Core.Instance.Connections.CreateConnection(connectionInfo);
                // Stored before Connect so that the message handler, the menu and Stop can already
                // find this connection.
                this.currentBacktesterConnection = connection;

                connection.Type = ConnectionType.Demo;
                // Handlers are attached before Connect so that early state changes and connecting
                // progress are seen; Stop detaches them.
                connection.StateChanged += CurrentBacktesterConnection_StateChanged;
                connection.ConnectingProgressChanged += CurrentBacktesterConnection_ConnectingProgressChanged;

                var settings = connection.Settings;

                // Each setting is written only if it exists under that name with the expected item
                // type; anything else is skipped without error.
                if (settings.GetItemByName("CONSOLE_START_PARAMETERS") is SettingItemObject existedConsoleProcessInfoSettings)
                    existedConsoleProcessInfoSettings.Value = existedConsoleProcessInfo;

                if (settings.GetItemByName("StrategyKey") is SettingItemString strategyKeySettings)
                    strategyKeySettings.Value = backtestResult.StrategyInfo.Key.ToString();

                if (settings.GetItemByName("StrategySettings") is SettingItemObject strategySettings)
                    strategySettings.Value = backtestResult.StrategySettings;

                // A non-interactive run is started as a quick backtest.
                if (settings.GetItemByName("IsQuickBacktesting") is SettingItemBoolean isQuickBacktestingSettings)
                    isQuickBacktestingSettings.Value = !bactestingIteractionOptions.IsInteractive;

                if (settings.GetItemByName("TimerChange") is SettingItemInteger timerChangeSettings)
                    timerChangeSettings.Value = 000;

                if (settings.GetItemByName("fromDateTime") is SettingItemDateTime fromDateTimeSetting)
                    fromDateTimeSetting.Value = backtestResult.backtestingEnvironment.From;

                if (settings.GetItemByName("toDateTime") is SettingItemDateTime toDateTimeSetting)
                    toDateTimeSetting.Value = backtestResult.backtestingEnvironment.To;

                // Quote generation starts at the separate start time only when that option is on;
                // otherwise it starts at From.
                if (settings.GetItemByName("quoteGenerationStartDateTime") is SettingItemDateTime quoteGenerationStartDateTimeSetting)
                    quoteGenerationStartDateTimeSetting.Value = backtestResult.backtestingEnvironment.UseSepareteQuoteGenerationStartDateTime ? backtestResult.backtestingEnvironment.QuoteGenerationStartDateTime : backtestResult.backtestingEnvironment.From;

                if (settings.GetItemByName("HistoryPlayerSpeed") is SettingItemObject HistoryReplaySpeedSetting)
                    HistoryReplaySpeedSetting.Value = new SetHistoryPlayerSpeedRequest()
                    {
                        HistoryPlayerSpeed = bactestingIteractionOptions.Speed.HistoryPlayerSpeed,
                        Delay = bactestingIteractionOptions.Speed.Delay,
                    };

                if (settings.GetItemByName("SkipBactestResultsForOptimization") is SettingItemBoolean optimizationSettings)
                    optimizationSettings.Value = isOptimization;

                // Only symbols whose business object is in the Fair state and that are
                // market-replay items get fee and clearing parameters; others are left out.
                if (settings.GetItemByName("SymbolParams") is SettingItemObject symbolParams)
                    symbolParams.Value = backtestResult.backtestingEnvironment.SymbolItems
                        .Where(x => (x.Symbol as BusinessObject)?.State == BusinessObjectState.Fair)
                        .OfType<SymboltemMarketReplay>()
                        .Select(item =>
                        {
                            return new SymbolAdditionalParametersParameters
                            {
                                UniqueId = item.UniqueId,
                                Fee = new FeeCalculationSettings(item.Fee),
                                ClearingParameters = new ClearingParameters(item.ClearingParameters)
                        };
                        })
                        .ToList();

                if (settings.GetItemByName("SnapshotStream") is SettingItemObject snapshotDataSetting)
                    snapshotDataSetting.Value = snapshotData;

                if (settings.GetItemByName("quotesCachePath") is SettingItemString cacheQuotePath)
                    cacheQuotePath.Value = Path.Combine(folderPath, $"{nameof(MarketReplayUtils.CacheHistorySingleFile)}.bin");

                if (settings.GetItemByName("UserImportantDataFolderPath") is SettingItemString UserImportantDataFolderPath)
                    UserImportantDataFolderPath.Value = backtestResult.folderToSave;

                // Writes the modified items back so the connection uses them on Connect.
                connection.Settings = settings;

                var connectionResult = connection.Connect();
                // A Disconnected result after Connect is reported through Error with the
                // connection's message.
                if (connectionResult.State == ConnectionState.Disconnected)
                    Error?.Invoke(connectionResult.Message);
            }
            catch (Exception ex)
            {
                // Any failure in caching, setup or connecting is reported through Error and
                // logged, and the method returns normally.
                Error?.Invoke(ex.Message);
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
            }
        }

        public override void Stop()
        {
            var currentBacktestingState = backtestResult.State;
            // Only a running or finished result is stopped; any other state returns at once.
            if (currentBacktestingState != BacktestingState.Processing && currentBacktestingState != BacktestingState.Finished) 
                return;

            // A running result passes through Cancelling; a finished one keeps its state.
            if (currentBacktestingState == BacktestingState.Processing)
                SetBacktestingResultSate?.Invoke(BacktestingState.Cancelling);

            // Cancels caching that may still be running and drops the source so it is not
            // cancelled twice.
            if (cacheHistoryCts != null)
            {
                cacheHistoryCts.Cancel();
                cacheHistoryCts.Dispose();
                cacheHistoryCts = null;
            }

            // With the options cleared, ChangeSpeed does nothing after Stop.
            bactestingIteractionOptions = null;
            if (currentBacktesterConnection != null)
            {
                // The snapshot is taken before Disconnect because SnapshotData.Create reads from
                // the live connection.
                if (!isOptimization)
                    SendResultData();

                // Handlers are removed before Disconnect so that the resulting Disconnected state
                // does not call Stop again from inside Stop.
                currentBacktesterConnection.StateChanged -= CurrentBacktesterConnection_StateChanged;
                currentBacktesterConnection.ConnectingProgressChanged -= CurrentBacktesterConnection_ConnectingProgressChanged;
                currentBacktesterConnection.Disconnect();

                Core.Instance.Connections.RemoveConnection(currentBacktesterConnection);
                currentBacktesterConnection = null;
            }

            historyCacheService.Free(backtestResult.Metadata.Id, backtestResult.backtestingEnvironment);

            // Reaches Cancelled only when the state reads Cancelling, that is when the run was
            // stopped while processing.
            if (backtestResult.State == BacktestingState.Cancelling)
                SetBacktestingResultSate?.Invoke(BacktestingState.Cancelled);

            Core.Instance.UnsubscribeFromCustomMessages(OnReciveCustomMessage, ConsoleTransportProtocol.BacktestingResultCustormMessage.MESSAGE_ID, ConsoleTransportProtocol.StrategyMetricsCustomMessage.MESSAGE_ID, ConsoleTransportProtocol.StrategyLogCustomMessage.MESSAGE_ID, CustomMessageEmulatorProgress.MESSAGE_ID, CustomMessageAllQuotesHaveBeenSent.MESSAGE_ID);

            // Raised last, after the connection, the cache and the message subscription are
            // released.
            ReplaceInteraction?.Invoke();
        }

        public override void ChangeSpeed(SetHistoryPlayerSpeedRequest currentSpeed)
        { 
            // Speed changes apply only to an interactive run that has not been stopped; the new
            // speed is both kept in the options and sent to the connection.
            if (bactestingIteractionOptions == null)
                return;

            if (!bactestingIteractionOptions.IsInteractive)
                return;

            bactestingIteractionOptions.Speed = currentSpeed;
            currentBacktesterConnection?.SendCustomRequest(currentSpeed);
        }

        public override void MakeStep()
        {
            // A step request is sent only over a connected connection; a failure to send is
            // logged, not thrown.
            if (currentBacktesterConnection == null) return;
            if (currentBacktesterConnection.State != ConnectionState.Connected) return;
            try
            {
                currentBacktesterConnection?.SendCustomRequest(new HistoryPlayerStepRequest());
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
            }
        }

        public override TradingPlatform.PresentationLayer.Plugins.NativeContextMenu GetVisualizationMenu()
        {
            var nativeMenu = new TradingPlatform.PresentationLayer.Plugins.NativeContextMenu();
            nativeMenu.Items.AddRange(GetMenuItems());
            return nativeMenu;
        }

        private void CurrentBacktesterConnection_StateChanged(object sender, ConnectionStateChangedEventArgs e)
        {
            var connectionState = e.NewState;
            // Losing the connection or an error ends the run through the same path as a user stop.
            if (connectionState is ConnectionState.Disconnected or ConnectionState.Error)
                    Stop();
        }

        private void CurrentBacktesterConnection_ConnectingProgressChanged(object sender, ConnectionConnectingProgressChangedEventArgs e)
        {
            NewLog?.Invoke(new LoggerEvent()
            {
                Date = Core.Instance.TimeUtils.DateTimeUtcNow,
                Event = e.Connection.ConnectingProgress,
                Type = LoggingLevel.Information
            });
        }

        private void OnReciveCustomMessage(CustomMessage customMessage)
        {
            if (currentBacktesterConnection == null) return;
            // Messages from other backtests share this subscription, so only those carrying this
            // connection's id are handled.
            if (customMessage.ConnectionId != currentBacktesterConnection.Id) return;

            switch (customMessage)
            {
                case CustomMessageEmulatorProgress cmProgress:
                    var previousProgressDate = currentProgressValueDate;
                    currentProgressValueDate = cmProgress.LastQuoteTime;

                    var previousProgressValue = currentProgressValue;
                    // The progress is the elapsed share of the backtest range: with From 10:00, To
                    // 12:00 and a last quote at 10:30, it is 30/120 = 0.25.
                    currentProgressValue = (cmProgress.LastQuoteTime - backtestResult.backtestingEnvironment.From).Ticks * 1f / (backtestResult.backtestingEnvironment.To - backtestResult.backtestingEnvironment.From).Ticks;

                    if (CurrentProgressValuePercent - previousProgressValue < 0.01 || currentProgressValueDate - previousProgressDate > TimeSpan.FromSeconds(1))
                        ProgressUpdated?.Invoke();
                    break;

                case CustomMessageAllQuotesHaveBeenSent:
                    // Progress is forced to the end of the range and 1 whatever the last progress
                    // message said.
                    currentProgressValueDate = backtestResult.backtestingEnvironment.To;
                    currentProgressValue = 1;

                    ProgressUpdated?.Invoke();

                    // An optimization pass stops here, with no snapshot, no Finished state and the
                    // cache still held until Stop.
                    if (isOptimization)
                        break;

                    SendResultData();

                    SetBacktestingResultSate?.Invoke(BacktestingState.Finished);
                    // The state becomes Finished, so a later Stop still runs its cleanup and frees
                    // the cache again.
                    historyCacheService.Free(backtestResult.Metadata.Id, backtestResult.backtestingEnvironment);
                    break;

                case ConsoleTransportProtocol.StrategyLogCustomMessage logMessage:
                    NewLog?.Invoke(new LoggerEvent()
                    {
                        Date = logMessage.Time,
                        Event = logMessage.Event,
                        Type = logMessage.EventType
                    });
                    break;

                case ConsoleTransportProtocol.StrategyMetricsCustomMessage strategyMetricsMessage:
                    MetricsUpdated?.Invoke(strategyMetricsMessage.Metrics);
                    break;

                case ConsoleTransportProtocol.BacktestingResultCustormMessage backtestingResultMessage:
                    // The result carried by the message becomes the result data, the run is marked
                    // Finished and its metadata is saved.
                    SetBacktestingResultData?.Invoke(backtestingResultMessage.Result);
                    SetBacktestingResultSate?.Invoke(BacktestingState.Finished);
                    backtestResult.SaveMetadata();
                    break;
            }
        }

        private void SendResultData()
        {
            // Builds the snapshot from the current connection, so it must run while that
            // connection still exists.
            var snapshotData = SnapshotData.Create(currentBacktesterConnection);
            SetBacktestingResultData?.Invoke(snapshotData);
        }
    }
}
