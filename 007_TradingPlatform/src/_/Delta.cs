/*
 * Ruler metric that adds up the Delta value of every bar in the measured range. It passes the
 * total, with the symbol and formatter, to VolumeProfileUtils.낿 to produce the label text.
 */
namespace 넎
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Chart;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;

    class Delta : 냣.BarRangeMetric
    {
        protected override string LabelText => nameof(Delta);

        public Delta(냣.RulerDefinition tool) : base(tool) { }
        protected override string 낿(너.MeasureData measure)
        {
            // A null result is returned when the bar range cannot be resolved.
            if (!TryGetBarRange(measure, out var range))
                return null;

            var vp = add(measure.Series.CashItem.historicalData, range, measure.Symbol, measure.ValueFormatter);
            return vp;

            static string add(HistoricalData data, Interval<int> range, Symbol symbol, IFormattedValueProvider formatter)
            {
                double sum = 0;
                // Both ends are inclusive, and each bar is read relative to the beginning of
                // history, matching how the indices were resolved.
                for (int i = range.From; i <= range.To; i++)
                {
                    var item = data[i, SeekOriginHistory.Begin];
                    sum += item[PriceType.Delta];
                }

                return VolumeProfileUtils.낿(sum, VolumeAnalysisField.Delta, symbol, formatter);
            }
        }
    }
}
