/*
 * Computes summed delta trades divided by summed trade count across the measured bars, shown as a
 * percentage with two decimals. It needs both a resolvable bar range and volume analysis that
 * passes IsVolumeAnalysisReady. Otherwise it returns null or the readiness message.
 */
namespace 냤
{
    using 넎;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
    using TradingPlatform.PresentationLayer.Renderers.Chart;

    class DeltaTradesRate : 넎.VolumeAnalysisMetric
    {
        protected override string LabelText => nameof(DeltaTradesRate);

        public DeltaTradesRate(냣.RulerDefinition tool) : base(tool) { }

        protected override string 낿(너.MeasureData measure)
        {
            if (!TryGetBarRange(measure, out var range))
                return null;

            if (!IsVolumeAnalysisReady(measure.Series.CashItem.historicalData, out var message))
                return message;

            double countTrades = 0;
            double deltaTrades = 0;
            for (int i = range.From; i <= range.To; i++)
            {
                var item = measure.Series.CashItem.historicalData[i, SeekOriginHistory.Begin];
                // Bars without volume analysis totals are skipped, so they add to neither sum.
                if (item.VolumeAnalysisData?.Total is not null)
                {
                    countTrades += item.VolumeAnalysisData.Total.Trades;
                    deltaTrades += item.VolumeAnalysisData.Total.DeltaTrades;
                }
            }
            // A zero trade count gives 0 instead of dividing by zero. Example: 30 delta trades
            // over 120 trades gives 25, shown as "25.00%".
            var rate = countTrades != 0 ? (deltaTrades / countTrades) * 100 : 0;

            return $"{rate:N2}%";
        }
    }
}
