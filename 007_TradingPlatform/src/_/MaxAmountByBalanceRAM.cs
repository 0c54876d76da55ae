/*
 * Adds up the Volume value of each bar in the measured range and formats the total with the
 * measure's value formatter. It returns null when the bar range cannot be resolved.
 */
namespace 넎
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Chart;

    class MaxAmountByBalanceRAM : 냣.BarRangeMetric
    {
        protected override string LabelText => nameof(MaxAmountByBalanceRAM);

        public MaxAmountByBalanceRAM(냣.RulerDefinition tool) : base(tool) { }

        protected override string 낿(너.MeasureData measure)
        {
            if (!TryGetBarRange(measure, out var range))
                return null;

            double sum = 0;
            for (int i = range.From; i <= range.To; i++)
            {
                var item = measure.Series.CashItem.historicalData[i, SeekOriginHistory.Begin];
                // Volumes are summed as doubles, so fractional volumes are kept.
                sum += item[PriceType.Volume];
            }
            return measure.ValueFormatter.FormatValue(sum);
        }
    }
}
