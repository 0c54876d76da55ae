// Chart centre (h/charta): the converter the chart gives each window over its main bars series (Chart.3, the
// overlays, the range renderer); absent from the repository. It is the window's time/price converter
// (PointsCoverter) over the cash-item series: times are the bars' times, prices the window's scale.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class CashItemPointsCoverter : PointsCoverter
    {
        public CashItemPointsCoverter(ChartWindow window, ChartCashItemSeries cashItemSeries)
            : base(window, cashItemSeries)
        {
            this.CashItemSeries = cashItemSeries;
        }

        /// <summary>The bars the times are read from.</summary>
        public ChartCashItemSeries CashItemSeries { get; }
    }
}
