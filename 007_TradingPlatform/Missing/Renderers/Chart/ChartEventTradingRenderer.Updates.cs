// Chart centre: the event-trading renderer subscribes its options' day bars and trades beside their
// quotes; like a quote (OnNewQuote), each only repaints the chart, which reads the prices again when it draws.
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class ChartEventTradingRenderer
    {
        private void OnNewDayBar(Symbol symbol, DayBar dayBar) => this.chart?.RedrawBuffer();

        private void OnNewLast(Symbol symbol, Last last) => this.chart?.RedrawBuffer();
    }
}
