// VWAP: the VWAP data cache 난.VwapDataCache that the VWAP drawing (ChartTools.CustomVwapDataCacheTool,
// DrawingTools.VwapToolView), the forward extensions (너.VwapForwardExtensions), the alerts (너.VwapAlerts) and the
// chart's VWAP renderer (ChartVwapRenderer, which named it VwapLoader) share; absent from the repository. It is the
// repository's VWAP instance manager (PluginHelpers) under the names its callers use.
using System;
using System.Collections.Generic;
using PluginHelpers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions;

namespace 난
{
    /// <summary>Loads the VWAP history of a request and follows its new and updated items.</summary>
    internal class VwapDataCache : VwapVolumeAnalysisInstanceManager
    {
        private readonly List<Action> loadedActions = new();
        private readonly List<Action<IVwapHistoryItem>> loadedItemActions = new();

        public VwapDataCache() => this.Loaded += this.OnLoaded;

        private void OnLoaded()
        {
            foreach (var action in this.loadedActions.ToArray())
                action();
            foreach (var action in this.loadedItemActions.ToArray())
                action(this.LastVwapItem);
        }

        /// <summary>Loads the request's VWAP history (a new request cancels the running one).</summary>
        public void RequestData(HistoryRequestParameters parameters) => this.Load(parameters);

        /// <summary>A new VWAP item came: the argument is the latest item.</summary>
        public void 낭(Action<IVwapHistoryItem> callback) => this.NewVwapItem += callback;

        public void 넌(Action<IVwapHistoryItem> callback) => this.NewVwapItem -= callback;

        /// <summary>The latest VWAP item was updated.</summary>
        public void 낿(Action<IVwapHistoryItem> callback) => this.VwapItemUpdated += callback;

        public void 낒(Action<IVwapHistoryItem> callback) => this.VwapItemUpdated -= callback;

        // the chart renderer's names
        public void AddOnLoadSuccessCallback(Action callback) => this.loadedActions.Add(callback);
        public void RemoveOnLoadSuccessCallback(Action callback) => this.loadedActions.Remove(callback);
        public void AddOnLoadSuccessCallback(Action<IVwapHistoryItem> callback) => this.loadedItemActions.Add(callback);
        public void RemoveOnLoadSuccessCallback(Action<IVwapHistoryItem> callback) => this.loadedItemActions.Remove(callback);

        /// <summary>An item of the loaded VWAP changed or a new one came (the argument is the latest item).</summary>
        public void AddOnItemUpdatedCallback(Action<IVwapHistoryItem> callback)
        {
            this.낿(callback);
            this.낭(callback);
        }

        public void RemoveOnItemUpdatedCallback(Action<IVwapHistoryItem> callback)
        {
            this.낒(callback);
            this.넌(callback);
        }

        public void LoadData(HistoryRequestParameters parameters) => this.Load(parameters);

        public void ClearData() => this.Reset();
    }
}
