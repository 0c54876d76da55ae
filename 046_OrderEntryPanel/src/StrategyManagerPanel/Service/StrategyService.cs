/*
 * Keeps a panel-side cache of strategies, each wrapped in a StrategyWrapper, in step with the core
 * strategy manager, and re-announces changes through its own events. The constructor subscribes to
 * the manager's created, removed, state-changed and script-updated events. Created strategies
 * enter the cache through AddStrategy, which also attaches per-strategy log and settings handlers;
 * removed strategies leave it and lose those handlers. Selection, bulk run, stop and update, and a
 * one-slot store of copied settings keyed by script are also kept here, and Dispose drops the
 * manager subscriptions and empties the cache.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace StrategyManagerPanel.Service
{
    sealed class StrategyService : IDisposable
    {
        private const string Name = "Strategy Service";

        /// <summary>
        /// Keyed by the core Strategy object, and read by every event handler here; each handler
        /// ignores strategies not found in it.
        /// </summary>
        private readonly Dictionary<Strategy, StrategyWrapper> cache;
        /// <summary>
        /// Holds at most one entry, because CopyStrategySettings clears it before storing.
        /// </summary>
        private readonly Dictionary<ScriptKey, IList<SettingItem>> copiedStrategySettings;
        /// <summary>
        /// Raised by AddStrategy(StrategyInfo) right after creation, before anything here has
        /// cached the new strategy.
        /// </summary>
        public event Action<Strategy> OnBeforeNewStrategyAdded;
        public event Action<StrategyWrapper> OnStrategyAdded;
        public event Action<StrategyWrapper> OnStrategyRemoved;
        public event Action<StrategyWrapper> OnStrategyStateChanged;
        public event Action<StrategyWrapper> OnSelectedStrategyChanged;
        public event Action<StrategyWrapper> OnStrategySettingsChanged;
        public event Action<StrategyWrapper> OnScriptUpdated;
        public event Action<StrategyWrapper, LoggerEvent> OnNewLog;

        public StrategyWrapper SelectedStrategy { get; private set; }

        public bool HasStoppedStrategies => cache.Values.Any(w => !w.IsRunning);

        public bool HasWorkingStrategies => cache.Values.Any(w => w.IsRunning);

        public bool HasNewVersionAvailableStrategies => cache.Values.Any(w => w.NewVersionAvailable);

        public StrategyService()
        {
            this.cache = new Dictionary<Strategy, StrategyWrapper>();
            this.copiedStrategySettings = new Dictionary<ScriptKey, IList<SettingItem>>();

            // Strategy Manager Events
            Core.Instance.Strategies.StrategyRemoved += this.Strategies_StrategyRemoved;
            Core.Instance.Strategies.StrategyCreated += this.Strategies_StrategyCreated;
            Core.Instance.Strategies.StrategyStateChanged += this.Strategies_StrategyStateChanged;
            Core.Instance.Strategies.ScriptUpdated += Strategies_ScriptUpdated;
        }

        internal void AddStrategy(Strategy strategy)
        {
            strategy.NewLog += this.Strategy_NewLog;
            strategy.SettingsChanged += this.Strategy_SettingsChanged;

            // The index is computed from the current cache, so it must be worked out before this
            // wrapper is stored; e.g. if wrappers of the same script hold 1 and 3, this one gets
            // 2.
            var strategyWrapper = new StrategyWrapper(strategy, this.GetScriptIndex(strategy));
            // Indexer assignment replaces any wrapper already stored for this strategy instead of
            // throwing.
            this.cache[strategy] = strategyWrapper;
            Core.Instance.Loggers.Log(Name, $"'{strategy.Name}' was added.");
            this.OnStrategyAdded?.Invoke(strategyWrapper);
        }

        internal void AddStrategy(StrategyInfo strategyInfo)
        {
            // Nothing is cached here; only Strategies_StrategyCreated or a direct
            // AddStrategy(Strategy) call puts a strategy in the cache.
            var strategy = Core.Instance.Strategies.CreateStrategy(strategyInfo);
            this.OnBeforeNewStrategyAdded?.Invoke(strategy);
        }

        /// <summary>
        /// Only asks the core to delete; the cache entry is removed in Strategies_StrategyRemoved.
        /// </summary>
        internal static void RemoveStrategy(Strategy strategy)
        {
            Core.Instance.Strategies.DeleteStrategy(strategy);
            Core.Instance.Loggers.Log(Name, $"'{strategy.Name}' was removed.");
        }

        internal void SelectStategy(Strategy strategy)
        {
            // Null clears the selection and always notifies; an uncached strategy leaves the
            // selection unchanged, and reselecting the current one raises no event.
            if (strategy == null)
            {
                this.SelectedStrategy = null;
                this.OnSelectedStrategyChanged?.Invoke(null);
            }
            else if (this.cache.TryGetValue(strategy, out var strategyWrapper))
            {
                if (this.SelectedStrategy != strategyWrapper)
                {
                    this.SelectedStrategy = strategyWrapper;
                    this.OnSelectedStrategyChanged?.Invoke(strategyWrapper);
                }
            }
        }

        internal void UpdateStrategy(StrategyWrapper wrapper)
        {
            // Captured before stopping, because the stop request changes the state this flag is
            // read from.
            var hasRunningStrategy = wrapper.IsRunning;

            if (hasRunningStrategy)
            {
                wrapper.StopStrategyAsync();
            }

            // Read from the old instance before deletion and given to the replacement, so the
            // user's values carry over.
            var settings = wrapper.Strategy.Settings;
            RemoveStrategy(wrapper.Strategy);

            // The replacement comes from the script info with the same key; if none is listed, the
            // strategy stays deleted and no update is logged.
            var strategyInfo = Core.Instance.Strategies.All.FirstOrDefault(x => x.Key == wrapper.Strategy.Key);
            if (strategyInfo == null)
            {
                return;
            }

            var strategy = Core.Instance.Strategies.CreateStrategy(strategyInfo);
            strategy.Settings = settings;

            // The new wrapper is found only if the StrategyCreated handler has already cached the
            // new strategy; otherwise it is not restarted.
            if (hasRunningStrategy && this.cache.TryGetValue(strategy, out var newStrategyWrapper))
            {
                newStrategyWrapper.RunStrategyAsync();
            }

            Core.Instance.Loggers.Log(Name, $"'{wrapper.Strategy.Name}' was updated.");
        }

        internal void StopAllStrategies()
        {
            // Each wrapper's StopStrategyAsync itself skips strategies that are not Running or
            // PendingStop.
            foreach (var strategy in this.cache.Values)
            {
                strategy.StopStrategyAsync();
            }
        }

        internal void StartAllStrategies()
        {
            foreach (var strategy in this.cache.Values)
            {
                strategy.RunStrategyAsync();
            }
        }

        internal void UpdateAllStrategies()
        {
            // ToArray takes a snapshot, because each UpdateStrategy removes and re-creates
            // strategies and may change the cache during the loop.
            foreach (var strategy in this.cache.Values.Where(x => x.NewVersionAvailable).ToArray())
            {
                this.UpdateStrategy(strategy);
            }
        }

        internal bool HasCopiedStrategySettings(ScriptKey scriptKey) => this.copiedStrategySettings.ContainsKey(scriptKey);

        /// <summary>
        /// Copying replaces whatever was copied before, and the entry is keyed by script key, so
        /// TryGetCopiedStrategySettings offers it only to strategies of the same script.
        /// </summary>
        internal void CopyStrategySettings(StrategyWrapper strategyWrapper)
        {
            this.copiedStrategySettings.Clear();
            this.copiedStrategySettings[strategyWrapper.Strategy.Key] = strategyWrapper.Strategy.Settings;
        }

        internal bool TryGetCopiedStrategySettings(ScriptKey scriptKey, out IList<SettingItem> settings)
        {
            return this.copiedStrategySettings.TryGetValue(scriptKey, out settings);
        }

        void IDisposable.Dispose()
        {
            Core.Instance.Strategies.StrategyRemoved -= this.Strategies_StrategyRemoved;
            Core.Instance.Strategies.StrategyCreated -= this.Strategies_StrategyCreated;
            Core.Instance.Strategies.StrategyStateChanged -= this.Strategies_StrategyStateChanged;
            Core.Instance.Strategies.ScriptUpdated -= Strategies_ScriptUpdated;

            this.cache.Clear();
        }

        private void Strategy_NewLog(Strategy strategy, StrategyEventArgs e)
        {
            if (this.cache.TryGetValue(strategy, out var strategyWrapper))
            {
                // Logs build up for every cached strategy, but only the selected strategy's new
                // entries go out through OnNewLog.
                strategyWrapper.Logs.Add(e.LoggerEvent);

                if (SelectedStrategy != null && strategyWrapper.Equals(SelectedStrategy))
                {
                    this.OnNewLog?.Invoke(strategyWrapper, e.LoggerEvent);
                }
            }
        }

        private void Strategy_SettingsChanged(Strategy strategy)
        {
            if (this.cache.TryGetValue(strategy, out var strategyWrapper))
            {
                this.OnStrategySettingsChanged?.Invoke(strategyWrapper);
            }
        }

        private void Strategies_StrategyRemoved(Strategy strategy)
        {
            // Detached before the cache check, so this happens even for strategies that are not in
            // the cache.
            strategy.NewLog -= this.Strategy_NewLog;
            strategy.SettingsChanged -= this.Strategy_SettingsChanged;

            if (this.cache.TryGetValue(strategy, out var strategyWrapper))
            {
                this.cache.Remove(strategy);
                this.OnStrategyRemoved?.Invoke(strategyWrapper);
            }
        }

        private void Strategies_StrategyCreated(Strategy strategy)
        {
            // Stops a strategy that was already added directly from being wrapped and announced
            // twice.
            if (!cache.ContainsKey(strategy))
            {
                this.AddStrategy(strategy);
            }
        }

        private void Strategies_StrategyStateChanged(Strategy strategy, StrategyEventArgs e)
        {
            if (this.cache.TryGetValue(strategy, out var strategyWrapper))
            {
                this.OnStrategyStateChanged?.Invoke(strategyWrapper);

                var logSymbolName = "N/A";
                var logAccountName = "N/A";

                // If several symbol or account settings hold a value, the last one is logged;
                // "N/A" remains when none does.
                foreach (var setting in strategy.Settings)
                {
                    if (setting is SettingItemSymbol && (setting as SettingItemSymbol).Value is Symbol symbol)
                    {
                        logSymbolName = symbol.Name;
                    }

                    if (setting is SettingItemAccount && (setting as SettingItemAccount).Value is Account account)
                    {
                        logAccountName = account.Name;
                    }
                }

                Core.Instance.Loggers.Log(Name, $"'{strategy.Name}' state changed to: '{e.StrategyState}', Symbol: {logSymbolName} Account: {logAccountName}.");
            }
        }

        private void Strategies_ScriptUpdated(ScriptInfo scriptInfo, ScriptInfoEventArgs e)
        {
            // Iterates over a copy, so OnScriptUpdated handlers may change the cache while the
            // loop runs.
            foreach (var strategyWrapper in this.cache.Values.ToList())
            {
                if (strategyWrapper.Strategy.Key.Equals(scriptInfo.Key))
                {
                    this.OnScriptUpdated?.Invoke(strategyWrapper);
                }
            }
        }

        private int GetScriptIndex(Strategy strategy)
        {
            // Finds the smallest positive index not used by another wrapper of the same script;
            // e.g. taken indexes 1, 2 and 4 give 3, and with no other wrapper the result is 1.
            var strategyIndexes = this.cache.Values.Where(w => w.Strategy.Key.Equals(strategy.Key)).Select(w => w.Index).ToList();
            strategyIndexes.Sort();

            int result = 1;

            while (strategyIndexes.Contains(result))
            {
                result++;
            }

            return result;
        }
    }
}
