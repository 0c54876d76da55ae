/*
 * Toggles display of both orders and positions on the chart's trading-tools renderer as one
 * checkable menu item. The state lives in the renderer, so the command holds only the chart, and
 * Dispose drops it.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading
{
    public class AllPositionsOrdersVisibilityChartCommand : IChartCommand, ICheckable
    {
        private Chart _chart;

        public AllPositionsOrdersVisibilityChartCommand(Chart chart)
        {
            _chart = chart;
        }

        public bool IsActive => _chart.EvnorixChartTradingToolsRenderer.ShowOrders;

        public bool Visible => _chart?.EvnorixChartTradingToolsRenderer != null;

        public bool Enabled => _chart?.EvnorixChartTradingToolsRenderer != null;

        public string VisualName => ResLocalizer.LocalizedResourcesPluginsTradingToolsKit.ShowOrders;

        public void Execute()
        {
            // Only ShowOrders is read, so when the two flags differ both become its negation. For
            // example, orders shown and positions hidden ends with both hidden.
            var value = !_chart.EvnorixChartTradingToolsRenderer.ShowOrders;
            _chart.EvnorixChartTradingToolsRenderer.ShowOrders = value;
            _chart.EvnorixChartTradingToolsRenderer.ShowPositions = value;
        }

        public void Dispose() => _chart = null;
    }
}
