/*
 * Defines a synthetic long underlying position in UP_TRENG_GROUP: one bought call and one sold
 * put, one contract each. All members return fixed data, and each Structure read allocates new
 * objects.
 */
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    class SyntheticLongUnderlyingStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Synthetic long underlying";

        public override string GroupName => UP_TRENG_GROUP;

        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "syntethicLongUnderlying.png");

        /// <summary>
        /// A zero-width space leads the description. It is invisible when shown but included in the
        /// string.
        /// </summary>
        public override string Description => "\u200BSynthetic long stock strategy offers some downside protection. " +
            "If the trader's outlook is wrong and the underlying price falls slightly, " +
            "he will not suffer any loss. On the flip side, a stronger upside move is needed to produce a profit. ";

        /// <summary>
        /// Both legs state an offset of 0, so neither is shifted by the base class's Offset. The
        /// Definition also starts with a zero-width space, which affects any exact text comparison.
        /// </summary>
        public override OptionStrategyStructure Structure => new()
        {
            Definition = "\u200B+1 Call strike X1, -1 Put strike X2",
            Legs = new List<OptionStrategyStructureItem>
            {
                new() { Quantity=1, Side= Side.Buy, OptionType=OptionSymbolType.Call, ATMPriceOffset=0},
                new() { Quantity=1, Side= Side.Sell, OptionType= OptionSymbolType.Put, ATMPriceOffset=0}
            },
            Rule = new()
            {
                AllowedSymbolTypes = new[] { OptionSymbolType.Call, OptionSymbolType.Put },
            }
        };
        /// <summary>
        /// Creates a new instance through the parameterless constructor, with nothing carried over
        /// from this one.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new SyntheticLongUnderlyingStrategy();
    }
}
