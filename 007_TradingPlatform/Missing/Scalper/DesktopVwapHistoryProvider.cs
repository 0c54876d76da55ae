// The ladder's VWAP history provider (Plugins/Scalper/ScalperVwapIndicator); absent from the repository. It is the
// repository's VWAP instance manager (PluginHelpers), as the chart's VWAP cache VwapDataCache is, under the names the indicator uses.
using System;
using PluginHelpers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions;

namespace TradingPlatform.PresentationLayer.Plugins.Scalper
{
    internal class DesktopVwapHistoryProvider : VwapVolumeAnalysisInstanceManager
    {
        /// <summary>A VWAP item came or the latest one changed (the argument is the latest item).</summary>
        public event Action<IVwapHistoryItem> OnItemAdded
        {
            add { this.NewVwapItem += value; this.VwapItemUpdated += value; }
            remove { this.NewVwapItem -= value; this.VwapItemUpdated -= value; }
        }

        /// <summary>The manager logs a failed load and raises nothing, so this never fires.</summary>
        public event Action<IVwapHistoryItem> OnRequestError { add { } remove { } }

        public event Action OnHistoryLoaded
        {
            add => this.Loaded += value;
            remove => this.Loaded -= value;
        }

        /// <summary>Loads the request's VWAP history and follows it (a new request cancels the running one).</summary>
        public void ProcessRequest(HistoryRequestParameters parameters) => this.Load(parameters);

        public void ClearRequest() => this.Reset();
    }
}
