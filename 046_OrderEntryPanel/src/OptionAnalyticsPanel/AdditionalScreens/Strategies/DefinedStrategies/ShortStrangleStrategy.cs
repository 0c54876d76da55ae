/*
 * Defines a two-leg short strangle under VOLATILITY_BASED_TRENG_GROUP: one sold call and one sold
 * put. Every member returns constants, and Structure is rebuilt on each read.
 */
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    class ShortStrangleStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Short strangle";

        public override string GroupName => VOLATILITY_BASED_TRENG_GROUP;

        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "shortStrangle.png");

        public override string Description => "The short strangle is a neutral strategy in options trading that " +
            "involve the simultaneous selling of a slightly out-of-the-money " +
            "put and a slightly out-of-the-money call of the same underlying and expiration date.";

        /// <summary>
        /// The legs and allowed types match the short straddle's. Here UseSameATMPrice is left
        /// unset, and that is the only structural difference between the two strategies.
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
            }
        };
        /// <summary>
        /// Builds a new instance through the parameterless constructor, taking nothing from this
        /// one.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new ShortStrangleStrategy();
    }
}
