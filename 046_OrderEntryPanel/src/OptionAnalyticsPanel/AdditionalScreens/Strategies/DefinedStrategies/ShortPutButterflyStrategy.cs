/*
 * Defines a three-leg put butterfly made only of puts, grouped under VOLATILITY_BASED_TRENG_GROUP.
 * All members return constants, and Structure is rebuilt on every access.
 */
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    class ShortPutButterflyStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Short put butterfly";

        public override string GroupName => VOLATILITY_BASED_TRENG_GROUP;

        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "shortPutButterfly.png");

        public override string Description => "The butterfly spread is a neutral strategy that is a combination of a " +
            "bull spread and a bear spread. " +
            "It is a limited profit, limited risk options strategy. There are 3 striking prices " + "involved in a butterfly spread and it can be constructed using calls or puts.";

        /// <summary>
        /// The outer puts are sold at -Offset and +Offset on either side of the middle leg, which
        /// buys two puts with no offset set. The net quantity is -1 + 2 - 1 = 0. The layout mirrors
        /// the call butterfly with puts in place of calls.
        /// </summary>
        public override OptionStrategyStructure Structure => new()
        {
            Definition = "-1 Put strike X1, +2 Put X2, -1 Put strike X3",
            Legs = new List<OptionStrategyStructureItem>
            {
                new() {Quantity=1, Side=Side.Sell, OptionType=OptionSymbolType.Put, ATMPriceOffset=-Offset},
                new() {Quantity=2, Side=Side.Buy, OptionType=OptionSymbolType.Put},
                new() {Quantity=1, Side=Side.Sell, OptionType=OptionSymbolType.Put, ATMPriceOffset=Offset}
            },
            Rule = new()
            {
                AllowedSymbolTypes = new[] { OptionSymbolType.Put },
            }
        };
        /// <summary>
        /// Returns a fresh instance made by the parameterless constructor, with no state copied.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new ShortPutButterflyStrategy();
    }
}
