namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// The main window's price-levels layer (a plain stand-in: it holds its chart and draws nothing of its own; the
    /// base renderer's drawing is all it does).
    /// </summary>
    public partial class ChartPriceLevelsRenderer : ChartBaseRenderer
    {
        protected readonly Chart chart;

        public ChartPriceLevelsRenderer(Chart chart) => this.chart = chart;
    }
}
