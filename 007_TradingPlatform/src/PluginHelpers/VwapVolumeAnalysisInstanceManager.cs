/*
 * Loads a symbol's history on a background task and walks the loaded items to record the latest
 * VWAP item and, for each range index, the position of its most recent item. After a load that was
 * not cancelled, it subscribes to live history events to keep that record current. Reset cancels
 * any running load, unsubscribes and disposes the current history, and clears the recorded state
 * under a shared lock. Load calls Reset first, and Dispose only calls Reset.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions;

namespace PluginHelpers
{
    internal class VwapVolumeAnalysisInstanceManager : IDisposable
    {
        /// <summary>
        /// Replaced on every Reset; a load captures the token current at its start, so a later
        /// Reset cancels only earlier loads.
        /// </summary>
        private CancellationTokenSource cancellationTokenSource;
        private readonly object syncRoot = new object();

        /// <summary>
        /// Maps a VWAP item's RangeIndex to the history index of the latest item with that range
        /// index. For example, items at indexes 0, 1, 2 with range indexes 5, 5, 6 leave {5: 1, 6:
        /// 2}.
        /// </summary>
        private readonly IDictionary<int, int> lastVwapByRangeIndex;

        public IDictionary<int, int> LastVwapByRangeIndex => lastVwapByRangeIndex;

        public event Action<IVwapHistoryItem>? VwapItemUpdated;
        public event Action<IVwapHistoryItem>? NewVwapItem;
        public event Action? Loaded;

        public bool IsLoadedSuccessfully { get; private set; }
        public bool IsLoading { get; private set; }

        public HistoricalData HistoricalData { get; private set; }
        public IVwapHistoryItem LastVwapItem { get; private set; }
        public bool ProcessInRealTime { get; set; }

        public VwapVolumeAnalysisInstanceManager()
        {
            lastVwapByRangeIndex = new ConcurrentDictionary<int, int>();

            ProcessInRealTime = true;
        }

        public void Load(HistoryRequestParameters parameters)
        {
            Reset();

            var token = cancellationTokenSource.Token;
            Task.Factory.StartNew(() =>
            {
                try
                {
                    IsLoadedSuccessfully = false;
                    IsLoading = true;

                    // Linking lets either this manager's Reset or the caller's token stop both the
                    // request and the loop below.
                    using var linkedSource = CancellationTokenSource.CreateLinkedTokenSource(token, parameters.CancellationToken);
                    var history = parameters.Symbol.GetHistory(new HistoryRequestParameters(parameters) { CancellationToken = linkedSource.Token });

                    // Index i, counted from the beginning of the history, is the value stored in
                    // LastVwapByRangeIndex.
                    for (var i = 0; i < history.Count; i++)
                    {
                        if (linkedSource.IsCancellationRequested)
                            break;

                        Process(history[i, SeekOriginHistory.Begin], i);
                    }

                    // Because Reset cancels inside the same lock, either it runs before this check
                    // and the history is disposed here, or it runs after the assignment and
                    // detaches and disposes it itself.
                    lock (syncRoot)
                    {
                        if (linkedSource.IsCancellationRequested)
                        {
                            history.Dispose();
                            return;
                        }

                        history.NewHistoryItem += OnNewHistoryItem;
                        history.HistoryItemUpdated += OnHistoryItemUpdated;

                        HistoricalData = history;
                        IsLoadedSuccessfully = true;
                    }
                    // Raised outside the lock, and only when the load was not cancelled.
                    Loaded?.Invoke();
                }
                catch (Exception ex)
                {
                    // Any failure is logged and leaves IsLoadedSuccessfully false.
                    Core.Instance.Loggers.Log(ex);
                }
                finally
                {
                    IsLoading = false;
                }
            }, token);
        }

        public void Reset()
        {
            lock (syncRoot)
            {
                cancellationTokenSource?.Cancel();
                cancellationTokenSource = new CancellationTokenSource();

                if (HistoricalData != null)
                {
                    HistoricalData.NewHistoryItem -= OnNewHistoryItem;
                    HistoricalData.HistoryItemUpdated -= OnHistoryItemUpdated;
                    HistoricalData.Dispose();
                    HistoricalData = null;
                }

                lastVwapByRangeIndex.Clear();
                LastVwapItem = null;
            }
        }

        private void OnNewHistoryItem(object sender, HistoryEventArgs e)
        {
            if (HistoricalData == null)
                return;

            // A new item is taken to be the last one in the history, so its index is Count - 1.
            Process(e.HistoryItem, HistoricalData.Count - 1);
            NewVwapItem?.Invoke(LastVwapItem);
        }

        private void OnHistoryItemUpdated(object sender, HistoryEventArgs e)
        {
            // When ProcessInRealTime is false only updates are skipped; new items are still
            // processed. Updates never change LastVwapByRangeIndex.
            if (!ProcessInRealTime)
                return;

            var vwapItem = e.HistoryItem as IVwapHistoryItem;
            if (vwapItem == null)
                return;

            LastVwapItem = vwapItem;

            VwapItemUpdated?.Invoke(vwapItem);
        }

        private void Process(IHistoryItem item, int index)
        {
            var vwapItem = item as IVwapHistoryItem;
            if (vwapItem == null)
                return;

            // A later item with the same range index overwrites the earlier index, so only the
            // most recent position is kept.
            lastVwapByRangeIndex[vwapItem.RangeIndex] = index;
            LastVwapItem = vwapItem;
        }

        public void Dispose() => Reset();
    }
}
