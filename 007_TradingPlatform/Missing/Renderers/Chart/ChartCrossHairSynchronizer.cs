// Chart centre: the crosshair shared between charts, written from its callers (absent from the repository).
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// The crosshair position of the chart under the mouse (its symbol, time in UTC ticks and price), handed to the other
    /// charts. Each chart follows it as its own crosshair's synchronization type says: charts of the same symbol get the
    /// time and the price, "all charts" get the time (and the price too when the symbol is the same).
    /// </summary>
    public sealed class ChartCrossHairSynchronizer
    {
        public static ChartCrossHairSynchronizer Instance { get; } = new ChartCrossHairSynchronizer();

        private readonly object locker = new object();
        private Chart source;

        public Symbol Symbol { get; private set; }
        public long Time { get; private set; }
        public double Price { get; private set; }

        /// <summary>Raised after each update or reset; the charts redraw (and scroll) on it.</summary>
        public event Action Updated;

        private ChartCrossHairSynchronizer()
        { }

        public void Update(Symbol symbol, long time, double price, Chart sourceChart)
        {
            lock (this.locker)
            {
                this.Symbol = symbol;
                this.Time = time;
                this.Price = price;
                this.source = sourceChart;
            }
            this.Updated?.Invoke();
        }

        public void Reset()
        {
            lock (this.locker)
            {
                if (this.source == null)
                    return;
                this.source = null;
                this.Symbol = null;
                this.Time = 0;
                this.Price = 0;
            }
            this.Updated?.Invoke();
        }

        /// <summary>
        /// Whether the shared crosshair is drawn on the chart (another chart is its source and the chart's own crosshair
        /// synchronization takes it), and which of its axes apply.
        /// </summary>
        public bool IsAppliedToChart(Chart chart, out bool isTimeApplied, out bool isPriceApplied)
        {
            isTimeApplied = false;
            isPriceApplied = false;

            Chart from;
            Symbol symbol;
            lock (this.locker)
            {
                from = this.source;
                symbol = this.Symbol;
            }
            if (chart == null || from == null || from == chart || chart.crossHairRenderer == null)
                return false;

            bool sameSymbol = symbol != null && Equals(chart.Model?.Symbol, symbol);
            switch (chart.crossHairRenderer.SynhronizationType)
            {
                case ChartCrossHairRendererSynhronizationType.AllChartWithSameSymbol:
                case ChartCrossHairRendererSynhronizationType.AllChartWithSameSymbolScroll:
                case ChartCrossHairRendererSynhronizationType.SameSymbolCharts:
                    isTimeApplied = isPriceApplied = sameSymbol;
                    break;
                case ChartCrossHairRendererSynhronizationType.AllCharts:
                case ChartCrossHairRendererSynhronizationType.AllChartsScroll:
                case ChartCrossHairRendererSynhronizationType.AllOpenedCharts:
                    isTimeApplied = true;
                    isPriceApplied = sameSymbol;
                    break;
            }
            return isTimeApplied || isPriceApplied;
        }
    }
}
