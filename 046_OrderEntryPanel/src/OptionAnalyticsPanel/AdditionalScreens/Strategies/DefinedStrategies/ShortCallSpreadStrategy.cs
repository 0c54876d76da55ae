/*
 * Defines a two-call spread filed under DOWN_TRENG_GROUP: one call sold and one call bought. Every
 * member yields constant data, and Structure is rebuilt on each access.
 */
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    class ShortCallSpreadStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name => "Short call spread";

        public override string GroupName => DOWN_TRENG_GROUP;

        public override string RelativeImagePath => Path.Combine(RELATIVE_IMAGE_BASE_PATH, "shortCallSpread.png");

        /// <summary>
        /// The text begins with a zero-width space. It does not show on screen but is part of the
        /// string, so length and equality checks see it.
        /// </summary>
        public override string Description => "\u200BThe short call spread option trading strategy is employed when the options" +
            " trader thinks that the price of the underlying asset will go down moderately in the near term.";

        /// <summary>
        /// The sold call states an offset of 0 explicitly, while the bought call takes Offset from
        /// the base class. The gap between the two legs therefore follows whatever Offset holds.
        /// </summary>
        public override OptionStrategyStructure Structure => new()
        {
            Definition = "-1 Call strike X1, +1 Call strike X2",
            Legs = new List<OptionStrategyStructureItem>
            {
                new() { Quantity=1, Side= Side.Sell, OptionType=OptionSymbolType.Call, ATMPriceOffset=0},
                new() { Quantity=1, Side= Side.Buy, OptionType= OptionSymbolType.Call, ATMPriceOffset=Offset}
            },
            Rule = new()
            {
                AllowedSymbolTypes = new[] { OptionSymbolType.Call, OptionSymbolType.Put },
            }
        };
        /// <summary>
        /// Creates a new instance through the parameterless constructor, with nothing taken from
        /// this one.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone() => new ShortCallSpreadStrategy();
    }
}
