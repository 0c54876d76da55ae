/*
 * Defines a synthetic short underlying position in DOWN_TRENG_GROUP: one sold call and one bought
 * put. Every member is constant, and Structure is rebuilt on each read.
 */
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    class SyntheticShortUnderlyingStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Synthetic short underlying";

        public override string GroupName => DOWN_TRENG_GROUP;

        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "syntheticShortUnderlying.png");

        /// <summary>
        /// Three zero-width spaces begin the text. They do not display but count in its length and
        /// in equality.
        /// </summary>
        public override string Description => "\u200B\u200B\u200BSynthetic short stock strategy offers some upside protection. " +
            "If the trader's outlook is wrong and the underlying stock price rises slightly, " +
            "he will not suffer any loss. On the flip side, a stronger downward move is necessary to produce a profit.";

        /// <summary>
        /// This is the mirror image of the synthetic long underlying legs, with Buy and Sell
        /// swapped and both offsets explicitly 0. AllowedSymbolTypes names the same two types,
        /// listed in the other order.
        /// </summary>
        public override OptionStrategyStructure Structure => new()
        {
            Definition = "-1 Call strike X1, +1 Put strike X2",
            Legs = new List<OptionStrategyStructureItem>
            {
                new() { Quantity=1, Side= Side.Sell, OptionType=OptionSymbolType.Call, ATMPriceOffset=0},
                new () { Quantity=1, Side= Side.Buy, OptionType=OptionSymbolType.Put, ATMPriceOffset=0}
            },
            Rule = new()
            {
                AllowedSymbolTypes = new[] { OptionSymbolType.Put, OptionSymbolType.Call },
            }
        };
        /// <summary>
        /// Returns a fresh instance from the parameterless constructor, with no state copied.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new SyntheticShortUnderlyingStrategy();
    }
}
