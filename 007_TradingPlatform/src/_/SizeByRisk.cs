/*
 * Computes the size that fits in the maximum risk amount. It divides the max risk by the money
 * value of the measured price move for one unit, then truncates to the decimals of the symbol's
 * minimum lot.
 */
namespace 냣
{
    using System;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;

    class SizeByRisk : RulerMetric
    {
        protected override string LabelText => nameof(SizeByRisk);

        public SizeByRisk(RulerDefinition tool) : base(tool)
        {

        }

        protected override string 낿(너.MeasureData measure)
        {
            // No risk limit gives the empty value instead of a size.
            if (double.IsNaN(measure.MaxRiskAmount))
                return EMPTY_VALUE;

            // Min and Max are used so the per-unit value is taken from the lower to the higher
            // price, whichever way the ruler was drawn.
            var amount = CalculateRiskValue(measure.Symbol, Side.Buy, measure.Prices.Min, measure.Prices.Max, 1);
            var precision = CoreMath.GetValuePrecision((decimal)measure.Symbol.MinLot);
            // ToZero truncates rather than rounds; e.g. 200 / 30 = 6.666..., with a precision of
            // 2, gives 6.66.
            return Math.Round(measure.MaxRiskAmount / amount, precision, MidpointRounding.ToZero).ToString();
        }

        internal static double CalculateRiskValue(Symbol symbol, Side side, double fromPrice, double toPrice, double quantity)
        {
            // A NaN quantity falls back to the minimum lot; the result is the value at toPrice
            // minus the value at fromPrice.
            if (double.IsNaN(quantity))
                quantity = symbol.MinLot;
            var value1 = symbol.CalculateValue(side, fromPrice, quantity);
            return symbol.CalculateValue(side, toPrice, quantity) - value1;
        }
    }
}
