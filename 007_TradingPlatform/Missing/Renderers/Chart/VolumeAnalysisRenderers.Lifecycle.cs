// Chart centre: the volume-analysis renderers' lifecycle under the names the renderers set calls them by
// (reload when shown or when the history or its volume analysis changes, let go of the history's events when hidden,
// the periodic tick), joined to the members the renderers hold.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class ChartVwapRenderer
    {
        internal void ReloadRequired(bool forceReload) => this.LoadData(forceReload);

        internal void UnsubscribeFromEvents() => this.ClearData();
    }

    public partial class ChartTimeHistogramRenderer
    {
        /// <summary>Takes the chart's current history and sessions again (its events with it) and starts the maxima anew.</summary>
        internal void ReloadRequired(bool forceReload)
        {
            this.OnTimeframeChanged(forceReload);
            this.NewChart();
        }

        internal void UnsubscribeFromEvents() => this.UnsubscribeFromHistoricalData();

        internal void OnTick() => this.ScrollToEnd();
    }

    public partial class ChartPowerTradesRenderer
    {
        internal void ReloadRequired(bool force)
        {
            this.ClearAllAreas(force);
            this.ReCalculate();
        }
    }

    public sealed partial class ClusterChartRenderer
    {
        /// <summary>The periodic update: rebuilds what the last draw cycles asked for (history, last bars, alerts).</summary>
        internal void OnTick() => this.UpdateRequestedComponentsAsync();

        /// <summary>Shown again (or allowed again): takes the chart's history and asks for its imbalances anew; when the
        /// history's volume analysis is already calculated the history counts as loaded.</summary>
        internal void OnVisibleOrAllowedChanged()
        {
            this.OnHistoryReloading();
            this.UpdateChartData();
            if (this.HistoricalData?.VolumeAnalysisCalculationProgress?.State == TradingPlatform.BusinessLayer.VolumeAnalysisCalculationState.Finished)
                this.OnHistoryLoaded();
        }

        /// <summary>Hidden: drops the imbalances; they are asked for anew when shown.</summary>
        internal void Reset()
        {
            this.ResetImbalances();
            this.OnHistoryReloading();
        }

        /// <summary>The volume analysis of the history is calculated: the imbalances are built from it.</summary>
        internal void OnCalculationCompleted()
        {
            this.OnHistoryReloading();
            this.UpdateChartData();
            this.OnHistoryLoaded();
        }

        /// <summary>More bars got their volume analysis: the last bars are updated on the next tick.</summary>
        internal void OnProgressChanged() => this.needUpdateBar = true;
    }
}
