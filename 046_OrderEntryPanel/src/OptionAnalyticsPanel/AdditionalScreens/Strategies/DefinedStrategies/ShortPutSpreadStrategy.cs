/*
 * Defines a two-put spread in UP_TRENG_GROUP: one put sold and one put bought. Every member is a
 * constant, and Structure is built anew on each read.
 */
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    class ShortPutSpreadStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Short put spread";
        public override string GroupName => UP_TRENG_GROUP;
        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "shortPutSpread.png");
        /// <summary>
        /// A zero-width space leads the text. It is invisible on screen but part of the string.
        /// </summary>
        public override string Description =>
            "\u200BBull put spreads can be implemented by selling a higher striking put option and buying a lower striking " +
            "put option on the same underlying with the same expiration date";
        /// <summary>
        /// The bought put uses the literal offset -1 rather than the base class's Offset. Its
        /// distance from the sold put, which has offset 0, therefore stays fixed when Offset
        /// changes.
        /// </summary>
        public override OptionStrategyStructure Structure => new()
        {
            Definition = "-1 Put strike X1, +1 Put strike X2",
            Legs = new List<OptionStrategyStructureItem>
            {
                new() { Quantity=1, Side= Side.Sell, OptionType=OptionSymbolType.Put, ATMPriceOffset=0 },
                new() { Quantity=1, Side= Side.Buy, OptionType= OptionSymbolType.Put, ATMPriceOffset=-1 }
            },
            Rule = new()
            {
                AllowedSymbolTypes = new[] { OptionSymbolType.Put }
            }
        };
        /// <summary>
        /// Creates a new instance through the parameterless constructor, with nothing passed from
        /// this one.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new ShortPutSpreadStrategy();
    }
}
