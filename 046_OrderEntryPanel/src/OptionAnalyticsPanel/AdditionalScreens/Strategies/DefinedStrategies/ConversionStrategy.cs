/*
 * Describes one fixed arbitrage strategy for the strategy picker: a display name, group, image
 * path and description, plus a three-leg structure of a bought underlier, a sold call and a bought
 * put, each of quantity one. The strategy screen reads these properties to fill its tree and
 * detail panel, and Clone hands back a fresh instance.
 */
using System.Collections.Generic;
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    internal class ConversionStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Conversion";

        public override string GroupName => ARBITRAGE_GROUP;

        public override string RelativeImagePath => Path.Combine(Utils.RELATIVE_STRATEGY_IMAGE_FOlDER, "conversion.png");

        public override string Description => 
            "A conversion is an arbitrage strategy in options trading that can be performed for a riskless profit when options are overpriced relative to the underlying stock.";

        /// <summary>
        /// Expression-bodied, so every read builds a new structure and leg list. None of the legs
        /// sets ATMPriceOffset, so each keeps the constructor default of 0. The rule limits option
        /// legs to calls and puts and switches UseSameATMPrice on.
        /// </summary>
        public override OptionStrategyStructure Structure => new OptionStrategyStructure
        {
            Definition = "+1 Lot Underlying, -1 Call strike X1, +1 Put strike X2",
            Legs = new List<OptionStrategyStructureItem>
            {
                new OptionStrategyStructureItem
                {
                    Quantity = 1,
                    Side = TradingPlatform.BusinessLayer.Side.Buy,
                    OptionType = OptionSymbolType.Underlier
                },
                new OptionStrategyStructureItem
                {
                    Quantity = 1,
                    Side = TradingPlatform.BusinessLayer.Side.Sell,
                    OptionType = OptionSymbolType.Call
                },
                new OptionStrategyStructureItem
                {
                    Quantity = 1,
                    Side = TradingPlatform.BusinessLayer.Side.Buy,
                    OptionType = OptionSymbolType.Put
                }
            },
            Rule = new OptionStrategyStructureRule
            {
                AllowedSymbolTypes = new OptionSymbolType[]
                { 
                    OptionSymbolType.Call, OptionSymbolType.Put
                },
                UseSameATMPrice = true
            }
        };

        /// <summary>
        /// The class holds no state, so a new instance is equivalent to the current one.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone()
        {
            return new ConversionStrategy();
        }
    }
}
