/*
 * Template for metrics that add up one volume analysis value over the measured bars. Subclasses
 * choose the field and how to read it from each bar's data. This class resolves the range, checks
 * readiness, sums the values, and passes the sum with the field to VolumeProfileUtils.낿.
 */
namespace 냤
{
    using 넎;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;

    abstract class VolumeAnalysisFieldMetric : VolumeAnalysisMetric
    {
        protected VolumeAnalysisFieldMetric(냣.RulerDefinition tool) : base(tool)
        {

        }

        protected abstract VolumeAnalysisField VolumeAnalysisField { get; }
        protected abstract double? GetValue(VolumeAnalysisData data);

        protected override string 낿(너.MeasureData measure)
        {
            if (!TryGetBarRange(measure, out var range))
                return null;

            if (!IsVolumeAnalysisReady(measure.Series.CashItem.historicalData, out var message))
                return message;

            double sum = 0;
            for (int i = range.From; i <= range.To; i++)
            {
                var item = measure.Series.CashItem.historicalData[i, SeekOriginHistory.Begin];
                // GetValue can receive null data for a bar; a null result counts as zero, so such
                // bars don't stop the sum.
                sum += GetValue(item.VolumeAnalysisData) ?? 0;
            }

            return VolumeProfileUtils.낿(sum, this.VolumeAnalysisField, measure.Symbol, measure.ValueFormatter);
        }
    }
}
