/*
 * Collapses or expands every trading-tool view on the chart together. Execute takes the first
 * view's Collapsed state as the reference and sets every view to its opposite, so mixed states
 * become uniform. With no views it returns without change.
 */
using System.Linq;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading
{
    public class CollapseAllPositionsOrdersChartCommand : IChartCommand
    {
        private Chart _chart;
        public CollapseAllPositionsOrdersChartCommand(Chart chart)
        {
            _chart = chart;
        }
        public bool IsActive => _chart?.EvnorixChartTradingToolsRenderer?.ShowTrades ?? false;
        public bool Visible => _chart?.EvnorixChartTradingToolsRenderer != null;
        public bool Enabled => _chart?.EvnorixChartTradingToolsRenderer != null;
        public string VisualName => ResLocalizer.LocalizedResourceTsBuySellAll;

        public void Execute()
        {
            // OfType is lazy, so the sequence is enumerated twice: once by FirstOrDefault and once
            // by the loop.
            var res = _chart.EvnorixChartTradingToolsRenderer.AllTools.OfType<TradingToolViewBase>();
            var first = res.FirstOrDefault();
            if (first == null)
                return;
            var currentStatus = !first.Collapsed;
            foreach(var t in res)
                t.Collapsed = currentStatus;
        }

        public void Dispose() => _chart = null;
    }
}
