/*
 * Defines a two-leg short straddle in VOLATILITY_BASED_TRENG_GROUP: one sold call and one sold
 * put. All members return fixed values, and each read of Structure yields a new object graph.
 */
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    class ShortStraddleStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Short straddle";

        public override string GroupName => VOLATILITY_BASED_TRENG_GROUP;

        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "shortStraddle.png");

        public override string Description => "The short straddle - is a neutral options strategy that involve the " +
            "simultaneous " +
            "selling of a put and a call of the same underlying, strike price and expiration date.";

        /// <summary>
        /// The legs have the same types and quantities as the long straddle, but both sides are
        /// Sell. UseSameATMPrice is set, which distinguishes this rule from the short strangle's
        /// otherwise identical rule.
        /// </summary>
        public override OptionStrategyStructure Structure => new()
        {
            Definition = "-1 Call strike X1, -1 Put strike X2",
            Legs = new List<OptionStrategyStructureItem>
            {
                new() { Quantity=1, Side= Side.Sell, OptionType=OptionSymbolType.Call},
                new () { Quantity=1, Side= Side.Sell, OptionType=OptionSymbolType.Put}
            },
            Rule = new()
            {
                AllowedSymbolTypes = new[] { OptionSymbolType.Call, OptionSymbolType.Put },
                UseSameATMPrice = true
            }
        };

        /// <summary>
        /// Returns a new instance from the parameterless constructor, and nothing is copied from
        /// this one.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new ShortStraddleStrategy();
    }
}
