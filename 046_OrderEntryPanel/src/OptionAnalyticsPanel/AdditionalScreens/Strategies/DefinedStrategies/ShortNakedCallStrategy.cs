/*
 * Defines the simplest short position in DOWN_TRENG_GROUP: a single sold call with one contract.
 * Every member returns constants, and Structure is rebuilt on each read so callers cannot alter
 * later results.
 */
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    class ShortNakedCallStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Short naked call";

        public override string GroupName => DOWN_TRENG_GROUP;

        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "shortNakedCall.png");

        /// <summary>
        /// The leading zero-width space is invisible when shown but still part of the string, so
        /// comparisons against the text must include it.
        /// </summary>
        public override string Description => "\u200BThe naked call strategy involves writing out-of-the-money call options " +
            "without owning the underlying. It is a premium collection " +
            "options strategy employed when one is neutral to mildly bearish on the underlying.";
        /// <summary>
        /// There is a single leg with its offset set explicitly to 0, and the rule allows calls
        /// only. Definition carries no strike label because there is only one strike.
        /// </summary>
        public override OptionStrategyStructure Structure => new()
        {
            Definition = "-1 Call strike",
            Legs = new List<OptionStrategyStructureItem>
            {
                new() { Quantity=1, Side= Side.Sell, OptionType=OptionSymbolType.Call, ATMPriceOffset=0}
            },
            Rule = new()
            {
                AllowedSymbolTypes = new[] { OptionSymbolType.Call }
            }
        };
        /// <summary>
        /// Creates a new instance via the parameterless constructor, with nothing carried over.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new ShortNakedCallStrategy();
    }
}
