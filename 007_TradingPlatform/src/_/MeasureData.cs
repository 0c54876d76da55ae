/*
 * Carries one ruler measurement to the metric classes: mouse positions, symbol, time, bar and
 * price intervals, series and quantity. Most properties are init-only, while ValueFormatter and
 * MaxRiskAmount can still be set after construction.
 */
namespace 너
{
    using System.Drawing;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Chart;

    class MeasureData
    {
        public Point MouseDownPosition { get; init; }

        public Point CurrentMousePosition { get; init; }

        public Symbol Symbol { get; init; }

        public double TickSize { get; init; }

        public Interval<long> TimeTicks { get; init; }

        public Interval<int> Bars { get; init; }

        public Interval<double> Prices { get; init; }

        public double PriceDelta { get; init; }

        public ChartCashItemSeries Series { get; init; }

        public double Quantity { get; init; }

        public IFormattedValueProvider ValueFormatter { get; set; }

        /// <summary>
        /// The risk metrics treat NaN here as unavailable and show an empty value.
        /// </summary>
        public double MaxRiskAmount { get; set; }
    }
}
