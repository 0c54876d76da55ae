/*
 * Counts ticks across the measured bars by adding each bar's Ticks value. The total is printed
 * with invariant culture, and the method returns null when the bar range cannot be resolved.
 */
namespace 넎
{
    using System.Globalization;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Chart;

    class Ticks : 냣.BarRangeMetric
    {
        protected override string LabelText => nameof(Ticks);

        public Ticks(냣.RulerDefinition tool) : base(tool) { }

        protected override string 낿(너.MeasureData measure)
        {
            if (!TryGetBarRange(measure, out var interval))
                return null;
            int sum = 0;
            for (int i = interval.From; i <= interval.To; i++)
            {
                var item = measure.Series.CashItem.historicalData[i, SeekOriginHistory.Begin];
                // Each value is cast to int before adding, so any fractional part is dropped per
                // bar.
                sum += (int)item[PriceType.Ticks];
            }
            return sum.ToString(CultureInfo.InvariantCulture);
        }
    }
}
