/*
 * Base for ruler metrics that work over a range of bars. TryGetBarRange turns the measured bar
 * interval into history indices, and subclasses loop over them with both ends inclusive.
 */
namespace 냣
{
    using System;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Renderers.Chart;

    abstract class BarRangeMetric : RulerMetric
    {
        protected BarRangeMetric(RulerDefinition tool) : base(tool) { }
        /// <returns>true if data is ok</returns>
        protected bool TryGetBarRange(너.MeasureData measure, out Interval<int> pair)
        {
            pair = default(Interval<int>);
            // Fails only when both ends are negative; a negative start alone is clamped to 0
            // below, so a ruler starting left of the data still counts from the first bar.
            if (measure.Bars.Min < 0 && measure.Bars.Max < 0)
                return false;
            int from = measure.Series.GetIndex(Math.Max(0, measure.Bars.Min), ChartCashItemSeriesGetIndexType.Exactly);
            if (from < 0)
                return false;

            int to = measure.Series.GetIndex(measure.Bars.Max, ChartCashItemSeriesGetIndexType.Exactly);
            // An end with no exact match falls back to the last historical index, e.g. 100 bars of
            // history gives to = 99.
            if (to == -1)
                to = measure.Series.HistoricalDataCount - 1;
            pair = new Interval<int>(from, to);
            return true;
        }
    }
}
