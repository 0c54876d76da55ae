/*
 * Defines a three-leg position named underlying repair in DOWN_TRENG_GROUP: a sold lot of the
 * underlying, one bought put and two sold puts. All members return constants, and Structure is
 * rebuilt on every read.
 */
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    class UnderlyingRepairShortStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Underlying repair strategy";

        public override string GroupName => DOWN_TRENG_GROUP;

        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "underlyingRepairStrategy.png");

        /// <summary>
        /// The description starts with two zero-width spaces, which are invisible but part of the
        /// string.
        /// </summary>
        public override string Description => "\u200B\u200BThe underlying strategy is used as an alternative strategy to recover from a " +
            "loss after a long underlying position has suffered from a drop in the underlying price.";

        /// <summary>
        /// The bought put has an explicit offset of 0, and the two sold puts sit at -Offset.
        /// Counting options only, the signed quantity is +1 - 2 = -1. The rule lists Put only,
        /// while the first leg is typed Underlier, and the Definition begins with a zero-width
        /// space.
        /// </summary>
        public override OptionStrategyStructure Structure => new()
        {
            Definition = "\u200B-1 Lot Underlying, +1 Put strike X1, -2 Put strike X2",
            Legs = new List<OptionStrategyStructureItem>
            {
                new() { Quantity=1, Side= Side.Sell, OptionType=OptionSymbolType.Underlier},
                new() { Quantity=1, Side= Side.Buy, OptionType= OptionSymbolType.Put, ATMPriceOffset=0},
                new() { Quantity=2, Side= Side.Sell, OptionType= OptionSymbolType.Put, ATMPriceOffset=-Offset}
            },
            Rule = new()
            {
                AllowedSymbolTypes = new[] { OptionSymbolType.Put }
            }
        };
        /// <summary>
        /// Builds a new instance with the parameterless constructor, and nothing is passed from
        /// this one.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new UnderlyingRepairShortStrategy();
    }
}
