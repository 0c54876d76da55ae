/*
 * Shows the money value of the price move between the ruler's start and end for the measured
 * quantity, divided by the maximum risk amount, as a ratio with two decimals.
 */
namespace 냣
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Chart;

    class MaxBalanceDangerByRisk : RulerMetric
    {
        protected override string LabelText => "Account Risk Ratio";

        public MaxBalanceDangerByRisk(RulerDefinition tool) :


            base(tool)
        {
        }

        protected override string 낿(너.MeasureData measure)
        {
            // If either input is NaN, the method returns the EMPTY_VALUE text through loc._
            // instead of computing a ratio.
            if (double.IsNaN(measure.MaxRiskAmount) || double.IsNaN(measure.Quantity))
                return loc._(EMPTY_VALUE, null, nameof(MaxBalanceDangerByRisk));
            // The side is fixed to Buy, so the sign follows the ruler's direction; e.g. a value
            // change of 50 against a max risk of 200 gives 0.25, shown as "0.25".
            var value = CalculateRiskValue(measure.Symbol, Side.Buy, measure.Prices.From, measure.Prices.To, measure.Quantity) / measure.MaxRiskAmount;

            return value.ToString("N2");
        }

        internal static double CalculateRiskValue(Symbol symbol, Side side, double fromPrice, double toPrice, double quantity)
        {
            // A NaN quantity falls back to the symbol's minimum lot; the result is the value at
            // toPrice minus the value at fromPrice.
            if (double.IsNaN(quantity))
                quantity = symbol.MinLot;
            var value1 = symbol.CalculateValue(side, fromPrice, quantity);
            return symbol.CalculateValue(side, toPrice, quantity) - value1;
        }
    }
}
