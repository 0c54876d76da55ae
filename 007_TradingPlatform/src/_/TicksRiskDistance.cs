/*
 * Shows the distance between the ruler's lower and upper price in ticks, computed by the symbol
 * and formatted as an offset.
 */
namespace 냣
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;

    class TicksRiskDistance : RulerMetric
    {
        protected override string LabelText => nameof(TicksRiskDistance);

        public TicksRiskDistance(RulerDefinition tool) : base(tool) { }

        protected override string 낿(너.MeasureData measure)
        {
            return measure.Symbol.FormatOffset(measure.Symbol.CalculateTicks(measure.Prices.Min, measure.Prices.Max));
        }
    }
}
