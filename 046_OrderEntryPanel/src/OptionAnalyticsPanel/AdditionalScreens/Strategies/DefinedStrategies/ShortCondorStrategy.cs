/*
 * Defines a four-leg short condor built from one call pair and one put pair, one contract per leg,
 * in VOLATILITY_BASED_TRENG_GROUP. All members return fixed values, and Structure allocates a
 * fresh structure, list and array on every read.
 */
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    class ShortCondorStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Short condor";

        public override string GroupName => VOLATILITY_BASED_TRENG_GROUP;

        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "shortCondor.png");

        public override string Description =>
                    "The short condor is a neutral strategy. It is a limited risk, limited profit trading strategy that " +
                                "is structured to earn a profit when the underlying is perceived to be making a sharp move in either direction.";

        /// <summary>
        /// In each pair the bought leg leaves its offset unset, and its sold partner is shifted.
        /// The sold call sits at +Offset and the sold put at -Offset, so the two sold legs lie on
        /// opposite sides. The signed quantities sum to zero (+1 - 1 + 1 - 1 = 0).
        /// </summary>
        public override OptionStrategyStructure Structure => new()
        {
            Definition = "+1 Call strike X1, -1 Call X2, +1 Put strike X3, -1 Put strike X4",
            Legs = new List<OptionStrategyStructureItem>
            {
                new() {Quantity=1, Side=Side.Buy, OptionType=OptionSymbolType.Call},
                new() {Quantity=1, Side=Side.Sell, OptionType=OptionSymbolType.Call, ATMPriceOffset =Offset},
                new() {Quantity=1, Side=Side.Buy, OptionType=OptionSymbolType.Put},
                new() {Quantity=1, Side=Side.Sell, OptionType=OptionSymbolType.Put, ATMPriceOffset=-Offset}
            },
            Rule = new()
            {
                AllowedSymbolTypes = new[] { OptionSymbolType.Call, OptionSymbolType.Put },
            }
        };

        /// <summary>
        /// Returns a new instance from the parameterless constructor, and nothing from this
        /// instance is copied.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new ShortCondorStrategy();
    }
}
