/*
 * Describes a two-leg long strangle for the strategy list: one bought call and one bought put, one
 * contract each. Every member returns fixed values, so an instance holds no state of its own and
 * any instance describes the same strategy.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    class LongStrangleStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Long strangle";

        public override string GroupName => VOLATILITY_BASED_TRENG_GROUP;

        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "LongStrangle.png");

        public override string Description => "The long strangle is a neutral strategy in options trading that involve the simultaneous buying of a slightly out-of-the-money put and a slightly out-of-the-money call of the same underlying and expiration date.";

        /// <summary>
        /// Each read builds a new structure, list and array, so a caller that edits the result does
        /// not change what the next read returns. The legs are the same as the long straddle's, but
        /// this rule leaves UseSameATMPrice unset.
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
            }
        };

        /// <summary>
        /// Creates a new instance through the parameterless constructor, and nothing from this
        /// instance is passed across.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new LongStrangleStrategy();
    }
}
