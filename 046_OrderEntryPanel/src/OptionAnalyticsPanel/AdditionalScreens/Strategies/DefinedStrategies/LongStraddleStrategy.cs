using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    /*A long straddle is an option strategy that is related to options and involves the simultaneous buying of an at-the-money call and an at-the-money put option on the same underlying stock and the same expiration date. By itself, any option is a bet on the future volatility of a stock. The Long Straddle strategy is a bet on price volatility – that the price of the stock will move more than the price of the options.*/
    class LongStraddleStrategy : OptionAnalyticsStrategyBase
    {
        /// <summary>
        /// Display name of the strategy, paired with a diagram image and a leg layout that buys one
        /// call and one put.
        /// </summary>
        public override string Name => "Long straddle";

        public override string GroupName => VOLATILITY_BASED_TRENG_GROUP;

        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "longStraddle.png");

        public override string Description => "The long straddle - is a neutral options strategy that involve the simultaneous buying of a put and a call of the same underlying, strike price and expiration date.";

        /// <summary>
        /// A new structure is built on every read, so callers may change the legs without touching
        /// other instances. Neither leg sets an offset; UseSameATMPrice ties both legs to one
        /// strike.
        /// </summary>
        public override OptionStrategyStructure Structure => new()
        {
            Definition = "+1 Call strike X1, +1 Put strike X2",
            Legs = new List<OptionStrategyStructureItem>
            {
                new OptionStrategyStructureItem{Quantity=1, Side=Side.Buy, OptionType=OptionSymbolType.Call},
                new OptionStrategyStructureItem{Quantity=1, Side=Side.Buy, OptionType=OptionSymbolType.Put}
            },
            Rule = new()
            {
                AllowedSymbolTypes = new[] { OptionSymbolType.Call, OptionSymbolType.Put },
                UseSameATMPrice = true
            }
        };

        /// <summary>
        /// Clone builds a fresh instance, as the class holds no state to copy.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new LongStraddleStrategy();
    }
}
