// DOM surface panel: the chart panel's chart as the DOM surface panel names it (this.Chart).
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace ChartPanel
{
    public partial class ChartPanel
    {
        public Chart Chart => this.chart;
    }
}
