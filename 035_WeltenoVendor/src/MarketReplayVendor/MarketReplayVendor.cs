/*
 * Replays recorded market data from a file of length-prefixed protobuf QuotesHolder records as if
 * it were a live feed for the trading emulator. Connect reads the settings, and OnConnected first
 * writes every record dated before the start time straight into history storage through per-symbol
 * save managers. It then starts a background reader that refills a shared concurrent queue. The
 * emulator's main loop dequeues one record per pass, feeds it to clearing and order book
 * processing, and reports progress, while the delay step paces playback by the chosen speed. Two
 * reset events couple the threads: one wakes the reader when the queue runs low, the other gates
 * single-step play.
 */
#region Imports

using EmulatorBasedHelper;
using EmulatorBasedHelper.CustomMessages;
using EmulatorBasedHelper.CustomRequests;
using MarketReplayVendor.QuotesSaveManager;
using ProtoBuf;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingEmulator;
using TradingEmulator.Clearing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.History;
using TradingPlatform.BusinessLayer.History.Storage;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils;
using HistoryAggregationTick = TradingPlatform.BusinessLayer.HistoryAggregationTick;
using HistoryType = TradingPlatform.BusinessLayer.HistoryType;
using HistoryItemLast = TradingPlatform.BusinessLayer.HistoryItemLast;
using Task = System.Threading.Tasks.Task;
using Serializer = ProtoBuf.Serializer;

#endregion

namespace MarketReplayVendor
{
    /// <summary>
    /// This vendor replays historical market data.
    /// </summary>
    public sealed class MarketReplayVendor : TradeServerEmulatorVendorSelfQuoteGenerator
    {
        #region Constants

        private const string VENDOR_NAME = "Market Replay";
        private const string SETTING_NAME_USER_IMPORTANT_DATA_FOLDER_PATH = "UserImportantDataFolderPath";

        #endregion

        #region Fields

        /// <summary>
        /// Set only from the connection settings; when present it also turns on
        /// doNotInterruptDataSaving.
        /// </summary>
        private string userImportantDataFolderPath;
        
        /// <summary>
        /// When true, the trade and order history caches are flushed without cancellation at the
        /// end of replay and on an early disconnect.
        /// </summary>
        private bool doNotInterruptDataSaving;
        /// <summary>
        /// Path of the recorded quotes file opened in OnConnected; Connect must set it beforehand.
        /// </summary>
        private string quotesCachePath;
        /// <summary>
        /// Records earlier than this time are saved to history without being played, and replay
        /// time starts here.
        /// </summary>
        private DateTime quoteGenerationStartDateTime;
        /// <summary>
        /// Defaults to fast forward until a connection setting or a custom request replaces it.
        /// </summary>
        private SetHistoryPlayerSpeedRequest historyPlayerSpeed = new() { HistoryPlayerSpeed = HistoryPlayerSpeed.FastForward };        
        /// <summary>
        /// Time of the most recently dequeued record; it serves as the emulator's clock and gates
        /// LoadHistory.
        /// </summary>
        private DateTime lastQuoteTime;
        /// <summary>
        /// Last progress message pushed, kept to measure how far replay time has moved since then.
        /// </summary>
        private CustomMessageEmulatorProgress lastProgressValue;
        /// <summary>
        /// Minimum replay-time gap between progress messages, set by UpdateMinReportDelta.
        /// </summary>
        private TimeSpan minReportDelta = TimeSpan.Zero;
        /// <summary>
        /// Gate for on-tick play: each Set releases the delay step once.
        /// </summary>
        private readonly ManualResetEventSlim waitStepResetEvent = new();

        /// <summary>
        /// Delays at or above this use Task.Delay; shorter ones are spun with the stopwatch.
        /// </summary>
        private readonly TimeSpan minDelay = TimeSpan.FromMilliseconds(1);
        private readonly Stopwatch stopwatch = new();
        /// <summary>
        /// Records handed in file order from the pre-history pass and the reader task to the main
        /// loop.
        /// </summary>
        private readonly ConcurrentQueue<QuotesHolder> buffer = new();
        /// <summary>
        /// Signals the reader task to fill the buffer; the main loop sets it and the reader resets
        /// it once the buffer is full.
        /// </summary>
        private readonly ManualResetEventSlim resetEvent = new();
        /// <summary>
        /// Set by the reader right after it enqueues the file's last record.
        /// </summary>
        private bool allHistoryProcessed;
        /// <summary>
        /// Per-symbol save managers keyed by symbol id and created in OnConnected; the three
        /// dictionaries cover bid/ask, last and mark quotes.
        /// </summary>
        private readonly ConcurrentDictionary<string, Level1QuotesSaveManager> level1QuotesSaveManagers = new ();
        private readonly ConcurrentDictionary<string, LastQuotesSaveManager> lastQuotesSaveManagers = new();
        private readonly ConcurrentDictionary<string, MarkQuotesSaveManager> markQuotesSaveManagers = new();

        /// <summary>
        /// Cancels the background saving tasks of every save manager on disconnect.
        /// </summary>
        private CancellationTokenSource saveQuotesCts;

        private FileStream sourceQuotesFileStream = null;
        /// <summary>
        /// Number of records processed by the main loop, used by the delay frequency check.
        /// </summary>
        private long totalQuotesCount = 0L;

        #endregion

        #region Properties

        /// <inheritdoc />
        protected override string VendorName => VENDOR_NAME;

        /// <inheritdoc />
        protected override string UserImportantDataFolderPath => userImportantDataFolderPath;

        /// <inheritdoc />
        public override DateTime CurrentDateTimeUTC => lastQuoteTime;

        /// <inheritdoc />
        public override DateTime? ServerTime => CurrentDateTimeUTC;        

        #endregion

        #region Public methods

        /// <summary>
        /// Returns meta data for vendor
        /// </summary>
        /// <returns>Vendor meta data</returns>
        public static VendorMetaData GetVendorMetaData()
        {
            // The setting names listed here are the same ones Connect looks up.
            return new VendorMetaData
            {
                VendorName = VENDOR_NAME,
                GetConnectionParameters = () => new List<SettingItem>
                {
                    new SettingItemObject("SnapshotStream"),
                    new SettingItemString("quotesCachePath"),
                    new SettingItemObject("SymbolParams", new List<SymbolAdditionalParametersParameters>()),
                    new SettingItemString(SETTING_NAME_USER_IMPORTANT_DATA_FOLDER_PATH),
                    new SettingItemDateTime("quoteGenerationStartDateTime"),
                    new SettingItemObject("HistoryPlayerSpeed"),
                }
            };
        }

        /// <inheritdoc />
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            var connectionSettings = connectRequestParameters.ConnectionSettings;
            
            // A snapshot, when given, reloads the data source, whose symbols and sessions
            // containers the rest of Connect and OnConnected use.
            var snapshotStream = connectionSettings.GetItemByPath("SnapshotStream")?.Value as SnapshotData;
            if (snapshotStream != null)
            {
                dataSource.Reload(snapshotStream);
            }

            var quotesCache = connectionSettings.GetItemByPath("quotesCachePath")?.Value as string;
            if (quotesCache != null)
            {
                quotesCachePath = quotesCache;
            }

            var usrData = connectionSettings.GetItemByPath(SETTING_NAME_USER_IMPORTANT_DATA_FOLDER_PATH)?.Value as string;
            if(usrData != null)
            {
                userImportantDataFolderPath = usrData;
                // Giving a user data folder is what enables uninterrupted saving of trades and
                // order history.
                doNotInterruptDataSaving = true;
            }

            if (connectionSettings.GetItemByPath("SymbolParams") is SettingItemObject symbolsAdditionalParameters && 
                symbolsAdditionalParameters.Value is IEnumerable<SymbolAdditionalParametersParameters> symbols)
            {
                foreach (var symbolAdditionalParameters in symbols)
                {
                    // Each listed symbol gets a fee calculator, but a clearing manager is created
                    // only when the symbol is in the data source and names a sessions container.
                    CreateFeeCalculator(symbolAdditionalParameters.UniqueId, symbolAdditionalParameters.Fee);

                    if (dataSource.MessageSymbolDictionary.TryGetValue(symbolAdditionalParameters.UniqueId, out var messageSymbol) &&
                        !string.IsNullOrEmpty(messageSymbol.SessionsContainerId))
                    {
                        // FirstOrDefault yields null if no container in the snapshot has that id,
                        // and that null is passed on to ClearingManagerBase.Create.
                        var container = dataSource.SnapshotData.SessionsContainers.FirstOrDefault(x =>
                            x.Id == messageSymbol.SessionsContainerId);
                        
                        clearingManagers[symbolAdditionalParameters.UniqueId] =
                            ClearingManagerBase.Create(symbolAdditionalParameters.ClearingParameters, container);
                    }
                }
            }

            if (connectionSettings.GetItemByName("quoteGenerationStartDateTime") is SettingItemDateTime quoteGenerationStartDateTimeValue)
            {
                quoteGenerationStartDateTime = (DateTime)quoteGenerationStartDateTimeValue.Value;
            }

            if (connectionSettings.GetItemByName("HistoryPlayerSpeed") is SettingItemObject historyPlayerSpeedValue &&
                historyPlayerSpeedValue.Value is SetHistoryPlayerSpeedRequest historyPlayerSpeedRequest)
            {
                historyPlayerSpeed = historyPlayerSpeedRequest;
            }
            
            // The base connection runs only after every field above has been set.
            return base.Connect(connectRequestParameters);
        }

        /// <inheritdoc />
        public override void OnConnected(CancellationToken token)
        {
            // The report gap follows the speed chosen in Connect.
            UpdateMinReportDelta();
			
            // The clock starts at the start time, so LoadHistory serves data from here on.
            lastQuoteTime = quoteGenerationStartDateTime;
            lastProgressValue = new CustomMessageEmulatorProgress
            {
                LastQuoteTime = lastQuoteTime
            };

            saveQuotesCts = new CancellationTokenSource();
            var saveQuotesCt = saveQuotesCts.Token;

            // Managers must exist before the pre-history pass, which looks them up by symbol id;
            // records for symbols not in the snapshot have no manager and are not saved.
            foreach (var symbol in dataSource.SnapshotData.SymbolMessages)
            {
                var level1QuotesSaveManager = new Level1QuotesSaveManager(symbol.Id, historyStorage);
                level1QuotesSaveManager.StartSavingTask(saveQuotesCt);
                level1QuotesSaveManagers[symbol.Id] = level1QuotesSaveManager;

                var lastQuotesSaveManager = new LastQuotesSaveManager(symbol.Id, historyStorage);
                lastQuotesSaveManager.StartSavingTask(saveQuotesCt);
                lastQuotesSaveManagers[symbol.Id] = lastQuotesSaveManager;

                var markQuotesSaveManager = new MarkQuotesSaveManager(symbol.Id, historyStorage);
                markQuotesSaveManager.StartSavingTask(saveQuotesCt);
                markQuotesSaveManagers[symbol.Id] = markQuotesSaveManager;
            }
			
            // Opened read-only and kept open for the reader task; Disconnect closes it.
            sourceQuotesFileStream = new FileStream(quotesCachePath, FileMode.Open, FileAccess.Read);
            // Runs synchronously and leaves the stream just past the first record due for replay,
            // which it has already queued.
            ProcessHistoryBeforeQuotesSending(sourceQuotesFileStream, token);

            base.OnConnected(token);

            var mainLoopToken = MainEmulatorLoopCancellationToken.Token;
            // Set before the task starts so that it fills the buffer at once.
            resetEvent.Set();
            Task.Factory.StartNew(() =>
            {
                try
                {
                    while (true)
                    {
                        // Blocks until the main loop asks for more; cancelling the main loop token
                        // throws here, and the exception is caught and logged, ending the task.
                        resetEvent.Wait(mainLoopToken);

                        // Reads whole records until about 10000 are queued or the file ends, while
                        // the main loop may dequeue at the same time.
                        do
                        {                            
                            var delta = Serializer.DeserializeWithLengthPrefix<QuotesHolder>(sourceQuotesFileStream, PrefixStyle.Base128);
                            buffer.Enqueue(delta);

                            // The end check comes after enqueueing, so the last record is queued
                            // before allHistoryProcessed is set, and the task then ends for good.
                            if (sourceQuotesFileStream.Position >= sourceQuotesFileStream.Length)
                            {
                                allHistoryProcessed = true;
                                return;
                            }
                        }
                        while (buffer.Count < 10000);

                        // Rearms the gate and goes back to wait for the next low-buffer signal.
                        resetEvent.Reset();
                    }
                }                
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
                
            }, mainLoopToken, TaskCreationOptions.LongRunning, TaskScheduler.Default);
        }

        /// <inheritdoc />
        public override void Disconnect()
        {
            // Stops the save managers' background tasks first.
            saveQuotesCts?.Cancel();

            if (sourceQuotesFileStream != null)
            {
                sourceQuotesFileStream.Close();
                sourceQuotesFileStream.Dispose();
            }

            // The caches are flushed here only when replay stopped before its end; a finished
            // replay already flushed them in MainSimulationLoopProcess.
            if ((!allHistoryProcessed || !buffer.IsEmpty) && doNotInterruptDataSaving)
            {
                tradesCache?.WaitSaveAllData(CancellationToken.None);
                ordersHistoryCache?.WaitSaveAllData(CancellationToken.None);
            }
            base.Disconnect();
        }

        /// <inheritdoc />
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            // Only tick history for a known symbol is served, and only once replay time is set;
            // every other request returns null rather than an empty list.
            if (requestParameters is null)
            {
                return null;
            }

            if (lastQuoteTime == default)
            {
                return null;
            }

            if (requestParameters.Aggregation is not HistoryAggregationTick tickAggregation)
            {
                return null;
            }

            IQuotesSaveManagerGetHistory quotesSaveManager;
            switch (tickAggregation.HistoryType)
            {
                case HistoryType.Last:
                    if (!lastQuotesSaveManagers.TryGetValue(requestParameters.SymbolId, out var last))
                    {
                        return null;
                    }

                    quotesSaveManager = last;
                    break;

                case HistoryType.BidAsk:
                    if (!level1QuotesSaveManagers.TryGetValue(requestParameters.SymbolId, out var quote))
                    {
                        return null;
                    }

                    quotesSaveManager = quote;
                    break;

                case HistoryType.Mark:
                    if (!markQuotesSaveManagers.TryGetValue(requestParameters.SymbolId, out var mark))
                    {
                        return null;
                    }

                    quotesSaveManager = mark;
                    break;

                default:
                    return null;
            }

            // A copy is changed so the caller's request keeps its own ForceReload flag.
            var requestParametersCopy = requestParameters.Copy;
            requestParametersCopy.ForceReload = false;
            // Stored history covers what the save managers have already written; the next line
            // adds the quotes they still hold in memory for the same range.
            var history = historyStorage.Load(requestParametersCopy, out _);           
            
            history.Add(quotesSaveManager.GetNotSavedQuotesAsHistory(requestParametersCopy.FromTime, requestParametersCopy.ToTime));

            // Flattens the items of every loaded block into one list.
            return history.SelectMany(x => x.History).ToList();            
        }

        /// <inheritdoc />
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters orderRequest)
        {
            // Non-crypto accounts must be in the symbol's quoting currency; for example, a USD
            // account cannot trade a symbol quoted in EUR.
            if (orderRequest.Account is not CryptoAccount && orderRequest.Symbol.QuotingCurrency != orderRequest.Account.AccountCurrency)
            {
                return TradingOperationResult.CreateError(orderRequest.RequestId, "Account is not allowed for selected symbol");
            }

            return base.PlaceOrder(orderRequest);
        }

        /// <inheritdoc />
        public override void SendCustomRequest(RequestParameters parameters)
        {
            // The base handles the request first, and speed and step requests are then applied
            // here.
            base.SendCustomRequest(parameters);

            if (parameters is SetHistoryPlayerSpeedRequest request)
            {
                historyPlayerSpeed = request;
                UpdateMinReportDelta();
                // Releases a pending on-tick wait, so a new speed takes effect without waiting for
                // a step.
                waitStepResetEvent.Set();
                return;
            }

            if (parameters is HistoryPlayerStepRequest)
            {
                waitStepResetEvent.Set();                
            }
        }

        #endregion

        #region Protected methods

        /// <inheritdoc />
        protected override void MainSimulationLoopProcess(CancellationToken token)
        {
            try
            {
                // Below 100 queued records the reader is woken, so it starts refilling well before
                // the queue drains.
                if (buffer.Count < 100 && !allHistoryProcessed)
                {
                    resetEvent.Set();
                }

                if (buffer.TryDequeue(out var holder))
                {
                    // The emulator clock jumps to the record's own time.
                    lastQuoteTime = holder.QuoteTime;

                    if(holder.Dom is not null)
                    {
                        // Clearing runs on the order book before it is processed as a new quote.
                        ProcessClearing(holder.Dom);
                    }
                    
                    ProcessNewDom(holder);

                    // For example, at fast forward with the last report at 10:00:00, a record at
                    // 10:00:59 sends nothing and one at 10:01:01 sends progress.
                    if (lastQuoteTime - lastProgressValue.LastQuoteTime > minReportDelta)
                    {
                        lastProgressValue = new CustomMessageEmulatorProgress
                        {
                            LastQuoteTime = lastQuoteTime
                        };

                        PushMessage(lastProgressValue);
                    }

                    totalQuotesCount++;
                }
                else
                {
                    // An empty queue while the file is not finished just skips this pass while the
                    // reader catches up.
                    if (allHistoryProcessed)
                    {
                        // The caches are flushed before the all-sent message, with no cancellation
                        // when doNotInterruptDataSaving is set.
                        tradesCache.WaitSaveAllData(doNotInterruptDataSaving ? CancellationToken.None : token);
                        ordersHistoryCache.WaitSaveAllData(doNotInterruptDataSaving ? CancellationToken.None : token);

                        PushMessage(new CustomMessageAllQuotesHaveBeenSent());
                        // Cancelling the main loop ends replay and also the reader task's wait.
                        MainEmulatorLoopCancellationToken?.Cancel();
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <inheritdoc />
        protected override void DelayMainSimulationLoopProcess(CancellationToken token)
        {
            // FastForward matches neither case, so it adds no delay.
            switch (historyPlayerSpeed.HistoryPlayerSpeed)
            {
                case HistoryPlayerSpeed.Normal:
                    if (historyPlayerSpeed.Delay >= minDelay)
                    {
                        // The delay is skipped unless DelayFrequency is 1 or, when above 1, the
                        // count is a multiple of it; with 5 it waits at counts 0, 5 and 10, and
                        // with 0 or a negative value it never waits.
                        if (historyPlayerSpeed.DelayFrequency is not 1 && (!((historyPlayerSpeed.DelayFrequency > 1) && totalQuotesCount % historyPlayerSpeed.DelayFrequency == 0)))
                        {
                            break;
                        }

                        Task.Delay(historyPlayerSpeed.Delay, token).Wait(token);
                        break;
                    }

                    // Delays under minDelay are busy-waited with the stopwatch on every pass, with
                    // no frequency check.
                    stopwatch.Start();
                    while (stopwatch.Elapsed < historyPlayerSpeed.Delay)
                    {
                    }

                    stopwatch.Reset();
                    break;

                case HistoryPlayerSpeed.OnTick:
                    // Blocks until a step or speed request sets the event and then rearms it, so
                    // several Sets that arrive before the wait let only one pass through.
                    waitStepResetEvent.Wait(token);
                    waitStepResetEvent.Reset();
                    break;
            }
        }

        /// <inheritdoc />
        protected override void SaveQuote1ToDb(Quote q1)
        {
            // Quotes for symbols without a manager are dropped, and all three save methods route
            // quotes the same way.
            if (!level1QuotesSaveManagers.TryGetValue(q1.SymbolId, out var level1QuotesSaveManager))
            {
                return;
            }

            level1QuotesSaveManager.SaveQuote(q1);
        }

        /// <inheritdoc />
        protected override void SaveQuote3ToDb(Last q3)
        {
            if (!lastQuotesSaveManagers.TryGetValue(q3.SymbolId, out var lastQuotesSaveManager))
            {
                return;
            }

            lastQuotesSaveManager.SaveQuote(q3);
        }

        /// <inheritdoc />
        protected override void SaveMarkToDb(Mark mark)
        {
            if (!markQuotesSaveManagers.TryGetValue(mark.SymbolId, out var markQuotesSaveManager))
            {
                return;
            }

            markQuotesSaveManager.SaveQuote(mark);
        }

        #endregion

        #region Private methods

        private void UpdateMinReportDelta()
        {
            // Fast forward reports progress at most once per replayed minute, and other speeds
            // once per replayed second.
            minReportDelta = historyPlayerSpeed.HistoryPlayerSpeed == HistoryPlayerSpeed.FastForward
                ? TimeSpan.FromMinutes(1)
                : TimeSpan.FromSeconds(1);
        }

        /// <summary>
        /// Saves records dated before the start time straight to storage, then queues the first
        /// record at or after it and ends the pass. For example, with start 10:00 and records at
        /// 9:58, 9:59 and 10:00, the first two are saved and the third is queued.
        /// </summary>
        private void ProcessHistoryBeforeQuotesSending(FileStream fs, CancellationToken token)
        {
            try
            {
                // As a do-while it reads at least one record, and it stops on cancellation or at
                // the end of the stream.
                do
                {
                    if (token.IsCancellationRequested) break;

                    var delta = Serializer.DeserializeWithLengthPrefix<QuotesHolder>(fs, PrefixStyle.Base128);

                    if (delta.QuoteTime >= quoteGenerationStartDateTime)
                    {
                        buffer.Enqueue(delta);

                        break;
                    }

                    //q1
                    if (delta.Dom is not null &&
                        level1QuotesSaveManagers.TryGetValue(delta.Dom.SymbolId, out var level1QuoteSaveManager))
                    {
                        // For an order book, the level 1 quote generated from it is what gets
                        // saved.
                        level1QuoteSaveManager.SaveQuote(delta.Dom.GetGeneratedQuotesLevel1());
                    }

                    //q3 - Last
                    if (delta.Last is not null &&
                        lastQuotesSaveManagers.TryGetValue(delta.Last.SymbolId, out var lastQuotesSaveManager))
                    {
                        lastQuotesSaveManager.SaveQuote(delta.Last);
                    }

                    //Mark
                    if (delta.Mark is not null &&
                        markQuotesSaveManagers.TryGetValue(delta.Mark.SymbolId, out var markQuotesSaveManager))
                    {
                        markQuotesSaveManager.SaveQuote(delta.Mark);
                    }
                }
                while (fs.Position < fs.Length);
            }
            catch (Exception ex)
            {
                // A read or save failure is logged and ends the pass, and OnConnected then
                // continues.
                Core.Instance.Loggers.Log(ex);
            }
        }

        #endregion
    }
}
