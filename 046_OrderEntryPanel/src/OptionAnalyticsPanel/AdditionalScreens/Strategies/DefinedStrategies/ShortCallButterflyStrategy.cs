/*
 * Defines a three-leg call butterfly placed in VOLATILITY_BASED_TRENG_GROUP, made only of calls.
 * Its member values are constants, and Structure creates a new object graph each time it is read,
 * so callers never share leg objects.
 */
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    class ShortCallButterflyStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Short call butterfly";

        public override string GroupName => VOLATILITY_BASED_TRENG_GROUP;

        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "shortCallButterfly.png");

        public override string Description =>
            "The butterfly spread is a neutral strategy that is a combination of a bull spread and a bear spread. " +
            "It is a limited profit, limited risk options strategy. There are 3 striking prices " +
            "involved in a butterfly spread and it can be constructed using calls or puts.";

        /// <summary>
        /// The two outer calls are sold with ATMPriceOffset set to -Offset and +Offset. This puts
        /// them symmetrically around the middle leg, which buys two calls and leaves its offset
        /// unset. The signed quantities net to zero (-1 + 2 - 1 = 0).
        /// </summary>
        public override OptionStrategyStructure Structure => new()
        {
            Definition = "-1 Call strike X1, +2 Call X2, -1 Call strike X3",
            Legs = new List<OptionStrategyStructureItem>
            {
                new() {Quantity=1, Side= Side.Sell, OptionType=OptionSymbolType.Call, ATMPriceOffset=-Offset},
                new() {Quantity=2, Side= Side.Buy, OptionType= OptionSymbolType.Call },
                new() {Quantity=1, Side= Side.Sell, OptionType=OptionSymbolType.Call, ATMPriceOffset=Offset}
            },
            Rule = new()
            {
                AllowedSymbolTypes = new[] { OptionSymbolType.Call },
            }
        };
        /// <summary>
        /// Builds a new instance with the parameterless constructor, and no state is carried over
        /// from this one.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new ShortCallButterflyStrategy();
    }
}
