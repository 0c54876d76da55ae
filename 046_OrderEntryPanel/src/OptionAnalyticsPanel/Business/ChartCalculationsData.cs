/*
 * Bundles the inputs for option chart calculations: the underlier, the positions to chart, the
 * strike range, the pricing model, the price type used for implied volatility and the interest
 * rate in percent.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Options;

namespace OptionAnalyticsPanel.Business
{
    public class ChartCalculationsData
    {
        public Symbol Underlier { get; set; }
        public List<PositionContainer> Positions { get; set; }
        public double MinStrike { get; set; }
        public double MaxStrike { get; set; }
        public PriceModel PricingModel { get; set; }
        public OptionPriceType IVCalculationPriceType { get; set; }
        public double InterestRatePercent { get; set; }
    }
}
