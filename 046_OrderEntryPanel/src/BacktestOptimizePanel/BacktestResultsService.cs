/*
 * Shares one holder per strategy key among several users through reference counting, and the
 * holder loads and tracks that strategy's saved backtest results. GetHolderByKey creates and loads
 * a holder on the first request and only increments a counter after that. Each FreeService
 * decrements the counter, and at zero the holder is removed, saved and disposed. Every
 * GetHolderByKey call needs a matching FreeService, or the holder and its results stay alive.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace BacktestOptimizePanel
{
    internal sealed class BacktestResultsService<T> where T : ISaveOnClose, IDisposable
    {
        private readonly ConcurrentDictionary<string, T> dict;
        private readonly ConcurrentDictionary<string, int> refCountersDict;
        public BacktestResultsService()
        {
            dict = new ConcurrentDictionary<string, T>();
            refCountersDict = new ConcurrentDictionary<string, int>();
        }
        public T GetHolderByKey(StrategyInfo strategyInfo)
        {
            string key = strategyInfo.Key.ToString();
            if (dict.TryGetValue(key, out T result))
            {
                // Example: three GetHolderByKey calls give a count of 3; two FreeService calls
                // leave 1 and the holder stays, and the third removes it.
                refCountersDict[key]++;
                return result;
            }
            else
            {
                // T needs a public parameterless constructor; Laod runs before the holder is
                // stored, so later callers get it already loaded.
                result = Activator.CreateInstance<T>();
                result.Laod(strategyInfo);
                dict[key] = result;
                refCountersDict[key] = 1;
                return result;
            }
        }
        public void FreeService(StrategyInfo strategyInfo)
        {
            string key = strategyInfo.Key.ToString();
            // FreeService for a key that was never requested does nothing.
            if (refCountersDict.TryGetValue(key, out int refCount))
            {
                refCount--;
                refCountersDict[key] = refCount;

                if (refCount <= 0)
                {
                    refCountersDict.TryRemove(key, out _);
                    if (dict.TryRemove(key, out T result))
                    {
                        result.Save();
                        result.Dispose();
                    }
                }
            }
        }
    }
    internal sealed class BacktestResultsHolder : ISaveOnClose, IDisposable
    {
        /// <summary>
        /// Results are kept in the order they were added.
        /// </summary>
        private readonly List<BacktestResult> results;
        public event Action<BacktestResult> NewResult;
        public event Action<BacktestResult> ResultRemoved;

        public IEnumerable<BacktestResult> Results => results;
        public BacktestResultsHolder()
        {
            results = new List<BacktestResult>();
        }
        public void AddResult(BacktestResult backtestResult)
        {
            results.Add(backtestResult);
            NewResult?.Invoke(backtestResult);
        }
        public void RemoveResult(BacktestResult backtestResult)
        {
            // The result is disposed before its folder is deleted, so its interaction is stopped
            // and its logger closed first.
            backtestResult.Dispose();
            backtestResult.RemoveFiles();
            results.Remove(backtestResult);
            ResultRemoved?.Invoke(backtestResult);
        }
        public void Save()
        {
            //here we does not need to save, due of save th result on close - in constructor, and that is enough. Unlike SettingsPanel, for example, which saves to a common file, and it's necessary to do so when the window is closed.
        }
        public void Laod(StrategyInfo strategyInfo)
        {
            try
            {
                // Uses the same layout as the new-run constructor of BacktestResult: each
                // subfolder of the strategy folder is one saved result.
                var folderToSave = Path.Combine(Const.SCRIPTS_DATA_PATH, "Backtest results", strategyInfo.Key.ToString().EncodeFilePathPart());
                var dirs = Directory.EnumerateDirectories(folderToSave);

                foreach (var dir in dirs)
                {
                    // A folder that lacks metadata or fails to load is logged and skipped while
                    // the rest still load; the outer catch covers a missing strategy folder and
                    // leaves the list empty. Results loaded here do not raise NewResult.
                    try
                    {
                        results.Add(new BacktestResult(strategyInfo, dir));
                    }
                    catch (Exception ex)
                    {
                        Core.Instance.Loggers.Log(ex, loggingLevel: LoggingLevel.Medium);
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, loggingLevel: LoggingLevel.Medium);
            }
        }

        public void Dispose()
        {
            // Disposes every result but keeps its files on disk.
            foreach (var result in Results)
            {
                result.Dispose();
            }
        }
    }
}
