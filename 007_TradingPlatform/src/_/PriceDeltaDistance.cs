/*
 * Shows the measure's PriceDelta formatted with the symbol's own price formatting.
 */
namespace 냣
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;

    class PriceDeltaDistance : RulerMetric
    {
        protected override string LabelText => nameof(TimeRiskDistance);

        public PriceDeltaDistance(RulerDefinition tool) : base(tool) { }

        protected override string 낿(너.MeasureData measure)
        {
            return measure.Symbol.FormatPrice(measure.PriceDelta);
        }
    }
}
