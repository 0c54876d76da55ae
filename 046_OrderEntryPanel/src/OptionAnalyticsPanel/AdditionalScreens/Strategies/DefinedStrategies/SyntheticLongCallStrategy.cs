/*
 * Defines a two-leg synthetic long call in UP_TRENG_GROUP: a bought lot of the underlying plus a
 * bought put. Every member returns fixed data, and Structure creates fresh objects each time it is
 * read.
 */
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    class SyntheticLongCallStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Synthetic long call";

        public override string GroupName => UP_TRENG_GROUP;

        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "syntheticLongCall.png");

        /// <summary>
        /// The string begins with two zero-width spaces. They do not display but are counted in its
        /// length and in comparisons.
        /// </summary>
        public override string Description => "\u200B\u200BA synthetic long call is created when long stock position is combined " +
            "with a long put of the same series. It is so named because the established position " +
            "has the same profit potential as a long call. ";
        /// <summary>
        /// The Definition contains zero-width spaces around the word Underlying, so a plain-text
        /// search for the visible words may not match. The put leg has an explicit offset of 0, and
        /// the rule lists only Put, although the first leg is typed Underlier.
        /// </summary>
        public override OptionStrategyStructure Structure => new()
        {
            Definition = "\u200B+1 Lot \u200BUnderlying\u200B, +1 Put strike",
            Legs = new List<OptionStrategyStructureItem>
            {
                new() { Quantity=1, Side= Side.Buy, OptionType=OptionSymbolType.Underlier},
                new() { Quantity=1, Side= Side.Buy, OptionType= OptionSymbolType.Put, ATMPriceOffset=0}
            },
            Rule = new()
            {
                AllowedSymbolTypes = new[] { OptionSymbolType.Put },
            }
        };
        /// <summary>
        /// Creates a new instance via the parameterless constructor, with no state copied across.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new SyntheticLongCallStrategy();
    }
}
