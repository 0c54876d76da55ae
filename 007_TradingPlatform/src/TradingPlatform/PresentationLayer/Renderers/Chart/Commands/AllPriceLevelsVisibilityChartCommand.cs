/*
 * Chart menu command that shows or hides the chart's price-levels renderer as a whole. It counts
 * as checked only while at least one price level is active and the renderer is shown.
 */
using System.Reflection;
using TradingPlatform.PresentationLayer.Commands.Base;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands
{
    [Obfuscation(Exclude = true)]
    public class AllPriceLevelsVisibilityChartCommand : IChartCommand, ICheckable
    {
        private TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart;

        public AllPriceLevelsVisibilityChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart)
        {
            this.chart = chart;
        }

        /// <summary>
        /// Checked needs both an active price level and a visible renderer, so hiding the renderer
        /// unchecks it even while levels stay active.
        /// </summary>
        public bool IsActive => this.Enabled && chart.PriceLevelsRenderer.Visible;

        public bool Visible => chart?.PriceLevelsRenderer != null;

        public bool Enabled => chart.PriceLevelsRenderer.IsAnyPriceLevelActive();

        public string VisualName => ChartStrings.AllPriceLevelsVisibility();

        public void Execute() => chart.PriceLevelsRenderer.Visible = !chart.PriceLevelsRenderer.Visible;

        public void Dispose() => chart = null;
    }
}
