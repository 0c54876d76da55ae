/*
 * Implements a chart command that turns drawing tools, indicators, overlays, trade, order and
 * position markers, and active price levels on or off together. Execute asks AreObjectsVisible for
 * the combined state and writes its negation to every group present on the chart, so groups that
 * differed before end up agreeing. IsActive exposes that combined state to a checkable entry.
 * Visible depends on the chart still holding a tools renderer, and Dispose drops the chart
 * reference.
 */
using System.Linq;
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands
{
    /// <summary>
    /// Toggles visibility of all visual objects (studies, orders, positions, trades, tools) on the chart with a single command.
    /// </summary>
    public class AllObjectsVisibilityChartCommand : IChartCommand, IDisposable, ICheckable
    {
        private Chart chart;
        private bool enabled;

        /// <summary>
        /// Initializes an instance of the <see cref="AllObjectsVisibilityChartCommand"/> class.
        /// </summary>
        /// <param name="chart">Chart instance.</param>
        /// <param name="enabled">If true, command is enabled.</param>
        public AllObjectsVisibilityChartCommand(Chart chart, bool enabled)
        {
            this.chart = chart;
            this.enabled = enabled;
        }

        /// <summary>
        /// False once Dispose has cleared the chart, or while the chart has no tools renderer.
        /// </summary>
        public bool Visible => this.chart?.ToolsRenderer != null;

        public bool Enabled => this.enabled;

        public bool IsActive => this.AreObjectsVisible();

        public string VisualName => "Show/Hide All";

        public void Execute()
        {
            // If any present group is hidden, the whole chart is made visible. Only when every
            // present group is visible does the command hide them all.
            bool objectsVisibility = !this.AreObjectsVisible();

            // The tools flag is written only when at least one tool exists, which matches the
            // check in AreObjectsVisible.
            if (this.chart.ToolsRenderer.AllTools.Count > 0)
            {
                this.chart.ToolsRenderer.Visible = objectsVisibility;

                foreach (ToolView toolView in this.chart.ToolsRenderer.GetSelectedToolsList())
                    toolView.ToolWindowRenderer.Show();
            }

            if (this.chart.IndicatorRenderers.Count > 0)
            {
                foreach (ChartIndicatorRenderer indicatorRenderer in this.chart.IndicatorRenderers)
                    indicatorRenderer.Visible = objectsVisibility;
            }

            if (this.chart.Overlays.Count > 0)
            {
                foreach (ChartOverlay overlay in this.chart.Overlays)
                    overlay.MainPriceRenderer.Visible = objectsVisibility;
            }

            if (this.chart?.EvnorixChartTradingToolsRenderer != null)
                this.chart.EvnorixChartTradingToolsRenderer.ShowTrades = objectsVisibility;

            if (this.chart?.EvnorixChartTradingToolsRenderer != null)
            {
                this.chart.EvnorixChartTradingToolsRenderer.ShowOrders = objectsVisibility;
                this.chart.EvnorixChartTradingToolsRenderer.ShowPositions = objectsVisibility;
            }

            if (this.chart.PriceLevelsRenderer.IsAnyPriceLevelActive())
                this.chart.PriceLevelsRenderer.Visible = objectsVisibility;
        }

        /// <summary>
        /// Returns the AND of the visibility of each object group that is present, skipping absent
        /// groups, so a chart with nothing to toggle reports true and the next Execute writes
        /// false. For example, with tools visible and the first indicator hidden the result is
        /// false, and Execute then shows everything.
        /// </summary>
        private bool AreObjectsVisible()
        {
            bool flag = true;

            if (this.chart.ToolsRenderer.AllTools.Count > 0)
                flag &= this.chart.ToolsRenderer.Visible;

            // Only the first indicator and the first overlay are sampled, while Execute writes one
            // value to all of them.
            if (this.chart.IndicatorRenderers.Count > 0)
                flag &= this.chart.IndicatorRenderers.First<ChartIndicatorRenderer>().Visible;
            if (this.chart.Overlays.Count > 0)
                flag &= this.chart.Overlays.First<ChartOverlay>().MainPriceRenderer.Visible;

            if (this.chart?.EvnorixChartTradingToolsRenderer != null)
                flag &= this.chart.EvnorixChartTradingToolsRenderer.ShowTrades;

            if (this.chart?.EvnorixChartTradingToolsRenderer != null)
            {
                flag &= this.chart.EvnorixChartTradingToolsRenderer.ShowOrders;
                flag &= this.chart.EvnorixChartTradingToolsRenderer.ShowPositions;
            }

            if (this.chart.PriceLevelsRenderer.IsAnyPriceLevelActive())
                flag &= this.chart.PriceLevelsRenderer.Visible;

            return flag;
        }

        public void Dispose() => this.chart = null;
    }
}
