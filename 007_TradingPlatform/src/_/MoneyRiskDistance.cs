/*
 * Formats the money value of the measured price move. It uses either the measured quantity or, in
 * any other mode, a quantity of one, which also switches the label to "Size Risk".
 */
namespace 냣
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Chart;

    class MoneyRiskDistance : RulerMetric
    {
        private readonly MoneyValueMetricMode mode;

        protected override string LabelText => this.mode == MoneyValueMetricMode.ActualRiskMoney
            ? nameof(MoneyRiskDistance)
            : "Size Risk";

        public MoneyRiskDistance(RulerDefinition tool, MoneyValueMetricMode mode) : base(tool)
        {
            this.mode = mode;
        }

        protected override string 낿(너.MeasureData measure)
        {
            // Any mode other than ActualRiskMoney uses quantity 1, giving the value per unit.
            double quantity = this.mode == MoneyValueMetricMode.ActualRiskMoney
                ? measure.Quantity
                : 1;
            return FormatRiskValue(measure.Symbol, Side.Buy, measure.Prices.From, measure.Prices.To, quantity);
        }

        internal static string FormatRiskValue(Symbol symbol, Side side, double fromPrice, double toPrice, double quantity)
        {
            // A NaN quantity falls back to the minimum lot. The result is the value at toPrice
            // minus the value at fromPrice, so its sign depends on the order of the two prices.
            if (double.IsNaN(quantity))
                quantity = symbol.MinLot;
            var value1 = symbol.CalculateValue(side, fromPrice, quantity);
            var value2 = symbol.CalculateValue(side, toPrice, quantity) - value1;
            // Uses the quoting currency's formatting when the symbol has a quoting currency,
            // otherwise a plain two-decimal number.
            return symbol.QuotingCurrency?.FormatPriceWithCurrency(value2, true)
                   ?? value2.ToString("N2");
        }
    }
}
