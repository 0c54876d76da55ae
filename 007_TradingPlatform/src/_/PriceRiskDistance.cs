/*
 * Shows the ruler's two prices as symbol-formatted text, joined by the string from g.qf.넌냷().
 */
namespace 냣
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;

    class PriceRiskDistance : RulerMetric
    {
        protected override string LabelText => nameof(PriceRiskDistance);

        public PriceRiskDistance(RulerDefinition tool)
            : base(tool)
        {
        }

        protected override string 낿(너.MeasureData measure)
        {
            // A non-reversed interval prints From first; a reversed one prints To first.
            if (!measure.Prices.IsReversal)
                return measure.Symbol.FormatPrice(measure.Prices.From) + g.qf.넌냷() + measure.Symbol.FormatPrice(measure.Prices.To);
            return measure.Symbol.FormatPrice(measure.Prices.To) + g.qf.넌냷() + measure.Symbol.FormatPrice(measure.Prices.From);
        }
    }
}
