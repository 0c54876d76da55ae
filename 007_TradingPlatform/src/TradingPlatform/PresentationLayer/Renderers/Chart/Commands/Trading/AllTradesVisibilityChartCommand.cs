/*
 * Checkable chart command that flips whether the chart's trading-tools renderer draws trades.
 * IsActive and Execute both read the renderer's ShowTrades flag. Once Dispose drops the chart,
 * Visible and Enabled report false.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading
{
    public class AllTradesVisibilityChartCommand : IChartCommand, ICheckable
    {
        private Chart _chart;
        public AllTradesVisibilityChartCommand(Chart chart)
        {
            _chart = chart;
        }
        public bool IsActive => _chart.EvnorixChartTradingToolsRenderer.ShowTrades;
        public bool Visible => _chart?.EvnorixChartTradingToolsRenderer != null;
        public bool Enabled => _chart?.EvnorixChartTradingToolsRenderer != null;
        public string VisualName => ResLocalizer.LocalizedResourcesPluginsTradingToolsKit.ShowTrades;

        public void Execute()
        {
            // The new value is the inverse of the current flag, so each Execute alternates between
            // showing and hiding trades.
            var visible = !_chart.EvnorixChartTradingToolsRenderer.ShowTrades;
            SwitchVisibility(visible);
        }

        private void SwitchVisibility(bool visible)
            => _chart.EvnorixChartTradingToolsRenderer.ShowTrades = visible;
        
        public void Dispose() => _chart = null;
    }
}
