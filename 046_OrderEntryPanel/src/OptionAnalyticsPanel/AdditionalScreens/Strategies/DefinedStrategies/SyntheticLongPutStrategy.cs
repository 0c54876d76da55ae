/*
 * Defines a two-leg synthetic long put in DOWN_TRENG_GROUP: a sold lot of the underlying and a
 * bought call. The members return constants, and Structure is rebuilt on every access.
 */
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    class SyntheticLongPutStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Synthetic long put";

        public override string GroupName => DOWN_TRENG_GROUP;

        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "syntheticLongPut.png");

        /// <summary>
        /// Three zero-width spaces open the text. They are invisible but remain part of the string.
        /// </summary>
        public override string Description => "\u200B\u200B\u200BA synthetic long put is created when short stock position is combined " +
            "with a long call of the same series. " +
            "The synthetic long put is so named because the established position has the " +
            "same profit potential as long put.";

        /// <summary>
        /// The underlier leg is sold and the call is bought at an explicit offset of 0. The rule
        /// lists Call only, while the first leg is typed Underlier. The legs follow the order of
        /// the Definition text.
        /// </summary>
        public override OptionStrategyStructure Structure => new()
        {
            Definition = "-1 Lot Underlying, +1 Call strike",
            Legs = new List<OptionStrategyStructureItem>
            {
                new() { Quantity=1, Side= Side.Sell,OptionType= OptionSymbolType.Underlier},
                new() { Quantity=1, Side= Side.Buy, OptionType= OptionSymbolType.Call, ATMPriceOffset=0}
            },
            Rule = new()
            {
                AllowedSymbolTypes = new[] { OptionSymbolType.Call },
            }
        };
        /// <summary>
        /// Returns a new instance built by the parameterless constructor, with nothing taken from
        /// this one.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new SyntheticLongPutStrategy();
    }
}
