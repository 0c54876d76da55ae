/*
 * Defines the reversal as a three-leg position, filed under ARBITRAGE_GROUP: a sold lot of the
 * underlying, a bought call and a sold put, one unit each. All members return constant data, and
 * Structure is rebuilt on every read.
 */
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    class ReversalStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Reversal";

        public override string GroupName => ARBITRAGE_GROUP;

        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "reversal.png");

        public override string Description =>
            "A reversal, or reverse conversion, is an arbitrage strategy in options trading " +
            "that can be performed for a riskless profit when options are underpriced relative to the underlying.";

        /// <summary>
        /// The legs follow the order of the Definition text. That text is written by hand and is
        /// not built from the legs, so an edit to one needs a matching edit to the other. As in the
        /// straddles, UseSameATMPrice is true here.
        /// </summary>
        public override OptionStrategyStructure Structure => new()
        {
            Definition = "-1 Lot Underlying, +1 Call strike X1, -1 Put strike X2",
            Legs = new List<OptionStrategyStructureItem>
            {
                new() { Quantity=1, Side= Side.Sell,OptionType= OptionSymbolType.Underlier},
                new() { Quantity=1, Side= Side.Buy, OptionType= OptionSymbolType.Call },
                new() { Quantity=1, Side= Side.Sell,OptionType= OptionSymbolType.Put}
            },
            Rule = new()
            {
                AllowedSymbolTypes = new[] { OptionSymbolType.Call, OptionSymbolType.Put },
                UseSameATMPrice = true
            }
        };

        /// <summary>
        /// Returns a fresh instance built by the parameterless constructor, with nothing copied
        /// from this one.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new ReversalStrategy();
    }
}
