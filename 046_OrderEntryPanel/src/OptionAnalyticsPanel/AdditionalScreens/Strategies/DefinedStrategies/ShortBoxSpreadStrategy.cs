using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    /// <summary>
    /// Four-leg arbitrage layout with sold and bought calls and puts, kept in the order of the
    /// Definition text.
    /// </summary>
    class ShortBoxSpreadStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Short box spread";

        public override string GroupName => ARBITRAGE_GROUP;

        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "shortBoxSpread.png");

        public override string Description =>
            "The short box is an arbitrage strategy that involves selling a bull call spread together with the " +
            "corresponding bear put spread with the same strike prices and expiration dates. The short box is a " +
            "strategy that is used when the spreads are overpriced with respect to their combined expiration value.";

        /// <summary>
        /// The call pair and the put pair both span the base strike to Offset above it. For
        /// example, with an Offset of 5 and a base of 100, the calls are sold at 100 and bought at
        /// 105, and the puts are sold at 105 and bought at 100.
        /// </summary>
        public override OptionStrategyStructure Structure => new()
        {
            Definition = "-1 Call strike X1, +1 Call strike X2, -1 Put strike X3, +1 Put strike X4",
            Legs = new List<OptionStrategyStructureItem>
            {
                new() { Quantity=1, Side= Side.Sell, OptionType=OptionSymbolType.Call},
                new() { Quantity=1, Side= Side.Buy, OptionType= OptionSymbolType.Call, ATMPriceOffset=Offset},
                new() { Quantity=1, Side= Side.Sell, OptionType= OptionSymbolType.Put, ATMPriceOffset=Offset},
                new() { Quantity=1, Side= Side.Buy, OptionType= OptionSymbolType.Put}
            },
            Rule = new()
            {
                AllowedSymbolTypes = new[] { OptionSymbolType.Call, OptionSymbolType.Put },
                UseSameATMPrice = true
            }
        };

        /// <summary>
        /// Returns a new instance with default state.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new ShortBoxSpreadStrategy();
    }
}
