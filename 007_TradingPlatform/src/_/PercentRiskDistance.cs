/*
 * Shows the price change from the ruler's start to its end as a percentage of the start price,
 * rounded to two decimals.
 */
namespace 냣
{
    using System;
    using System.Globalization;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;

    class PercentRiskDistance : RulerMetric
    {
        protected override string LabelText => nameof(PercentRiskDistance);

        public PercentRiskDistance(RulerDefinition tool) : base(tool)
        {
        }

        protected override string 낿(너.MeasureData measure)
        {
            // Example: from 200 to 210 gives 10 * 100 / 200 = 5; a move from 210 down to 200 gives
            // -4.76.
            return Math.Round((measure.Prices.To - measure.Prices.From) * 100 / measure.Prices.From, 2).
                ToString(CultureInfo.CurrentCulture);
        }
    }
}
