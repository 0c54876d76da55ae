/*
 * Lets backtest runs share history folders on disk when their environments give the same cache
 * hash. CacheHistory records a run id on the matching item, downloads history only when that
 * item's folder is missing, and returns the folder path. Free removes the id. An item's usages and
 * folder change only under a lock on that item. An item with no users is deleted either when a
 * different item becomes the latest or when it is freed and is not the latest. Dispose deletes the
 * whole working-data folder.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using SimulationEnvironmentControls.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace BacktestOptimizePanel.Model
{
    internal sealed class HistoryCacheService : IDisposable
    {
        private readonly string consoleWorkingDataPath;

        private readonly ConcurrentDictionary<int, HistoryCacheItem> items;

        /// <summary>
        /// This is the item from the latest CacheHistory call. Free keeps it on disk even when it
        /// has no users, so a repeat run with the same hash can reuse its folder.
        /// </summary>
        private HistoryCacheItem lastItem;

        public HistoryCacheService()
        {
            consoleWorkingDataPath = Path.Combine(Const.TEMP_PATH, "ConsoleWorkingData");

            items = new ConcurrentDictionary<int, HistoryCacheItem>();
        }

        public string CacheHistory(string id, BacktestingEnvironment environment, CancellationToken token,
            IProgress<string> progress)
        {
            progress?.Report("Checking cached data for quotes generation...");

            var hash = environment.CalculateHashForHistoryCache();

            if (!items.TryGetValue(hash, out var item))
            {
                // Only the path is decided here, from a new GUID. The Directory.Exists check below
                // decides whether a download is needed.
                item = new HistoryCacheItem
                {
                    Hash = hash,
                    Path = Path.Combine(consoleWorkingDataPath, Guid.NewGuid().ToString())
                };

                items[item.Hash] = item;
            }

            // The previous latest item is saved before it is replaced, so it can be deleted after
            // this request if nothing uses it any more.
            var previousLastItem = lastItem;
            lastItem = item;

            lock (item)
            {
                item.Usages.Add(id);

                if (token.IsCancellationRequested)
                {
                    return null;
                }

                if (!Directory.Exists(item.Path))
                {
                    progress?.Report("Reload history for quotes generation");

                    MarketReplayUtils.CacheHistorySingleFile(environment.SymbolItems.OfType<SymboltemMarketReplay>(),
                        item.Path, environment.From, environment.To, token, progress);

                    if (token.IsCancellationRequested)
                    {
                        // The folder is deleted on cancellation. The item stays in the dictionary,
                        // so a later call with the same hash finds no folder and downloads again.
                        item.Remove();

                        return null;
                    }
                }
                else
                {
                    progress?.Report("Use cached data for quotes generation");
                }
            }


            if (previousLastItem != null)
            {
                lock (previousLastItem)
                {
                    if (!previousLastItem.Usages.Any())
                    {
                        items.TryRemove(previousLastItem.Hash, out _);
                        previousLastItem.Remove();
                    }
                }
            }

            return item.Path;
        }

        public void Free(string id, BacktestingEnvironment environment)
        {
            var hash = environment.CalculateHashForHistoryCache();

            if (!items.TryGetValue(hash, out var item))
            {
                return;
            }

            lock (item)
            {
                item.Usages.Remove(id);

                // For example, if two runs share the item and one frees it, the other still uses
                // it, so the folder stays.
                if (item.Usages.Any() || item.Hash == lastItem.Hash)
                {
                    return;
                }

                items.TryRemove(item.Hash, out _);

                item.Remove();
            }
        }

        public void Dispose()
        {
            try
            {
                Directory.Delete(consoleWorkingDataPath, true);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }
    }
}
