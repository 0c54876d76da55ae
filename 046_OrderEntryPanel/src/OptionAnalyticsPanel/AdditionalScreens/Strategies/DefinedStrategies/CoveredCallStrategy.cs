/*
 * Describes the covered call strategy for the strategy picker: a bought underlier lot and one sold
 * call, each of quantity one, with display text and an image file under the shared strategy image
 * folder. As with the other defined strategies, the screen reads Name, Description, Structure and
 * RelativeImagePath, and Clone returns a new instance of this stateless class.
 */
using System.Collections.Generic;
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    internal class CoveredCallStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Covered call";
        public override string GroupName => UP_TRENG_GROUP;
        public override string RelativeImagePath => Path.Combine(Utils.RELATIVE_STRATEGY_IMAGE_FOlDER, "coveredCall.png");
        public override string Description => "\u200BUsing the covered call option strategy, the investor gets to earn a premium writing calls while at the same time appreciate all benefits of underlying stock ownership, such as dividends and voting rights, unless he is assigned an exercise notice on the written call and is obligated to sell his shares.";

        /// <summary>
        /// Rebuilt on each read. The call leg sets ATMPriceOffset to 0 explicitly, the same value
        /// the constructor already gives. The rule lists only calls and leaves UseSameATMPrice at
        /// its default of false.
        /// </summary>
        public override OptionStrategyStructure Structure => new OptionStrategyStructure
        {
            Definition = "\u200B+1 Lot Underlying\u200B,\u200B -1 Call",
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
                    OptionType = OptionSymbolType.Call,
                    ATMPriceOffset = 0
                }
            },
            Rule = new OptionStrategyStructureRule
            {
                AllowedSymbolTypes = new OptionSymbolType[]
                {
                    OptionSymbolType.Call,
                },
            }
        };

        public override OptionAnalyticsStrategyBase Clone()
        {
            return new CoveredCallStrategy();
        }
    }
}
