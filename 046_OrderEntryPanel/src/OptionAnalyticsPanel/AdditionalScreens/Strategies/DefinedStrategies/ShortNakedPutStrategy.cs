/*
 * Defines a single sold put, one contract, filed under UP_TRENG_GROUP. The members return fixed
 * data, and each read of Structure produces a separate object graph.
 */
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    class ShortNakedPutStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Short naked put";

        public override string GroupName => UP_TRENG_GROUP;

        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "shortNakedPut.png");

        /// <summary>
        /// The description starts with a zero-width space, which is invisible but counts in the
        /// string's length and equality.
        /// </summary>
        public override string Description => "\u200BNaked put write or short naked put, this is a bullish options strategy " +
            "that is executed to earn a consistent profits by ongoing collection of premiums.";

        /// <summary>
        /// Only one leg exists, a sold put with an explicit offset of 0, and the rule admits puts
        /// only.
        /// </summary>
        public override OptionStrategyStructure Structure => new()
        {
            Definition = "-1 Put strike",
            Legs = new List<OptionStrategyStructureItem>
            {
                new() {Quantity=1, Side=Side.Sell, OptionType=OptionSymbolType.Put, ATMPriceOffset=0}
            },
            Rule = new()
            {
                AllowedSymbolTypes = new[] { OptionSymbolType.Put },
            }
        };
        /// <summary>
        /// Builds a new instance through the parameterless constructor, taking nothing from this
        /// one.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new ShortNakedPutStrategy();
    }
}
