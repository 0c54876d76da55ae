/*
 * Describes a call spread in UP_TRENG_GROUP: buy one call at offset 0 and sell one at offset 1,
 * with calls as the only allowed symbol type. Members are recomputed on each read, and Clone
 * returns a fresh instance.
 */
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies;

internal class LongCallSpreadStrategy : OptionAnalyticsStrategyBase
{
    public override string Name => "Long call spread";
    public override string GroupName => UP_TRENG_GROUP;
    public override string RelativeImagePath => Path.Combine("images/opStrategyImages/", "longCallSpread.png");
    public override string Description =>
        "\u200B\u200BThe bull call spread option trading strategy is employed when the options trader thinks that the price of the underlying asset will go up moderately in the near term.";
    public override OptionStrategyStructure Structure => new OptionStrategyStructure
    {
        Definition = "+1 Call strike X1, -1 Call strike X2",
        Legs =
        [
            new OptionStrategyStructureItem
            {
                // The sold leg is one offset step above the bought one. Widening the spread means
                // raising the second offset, for example to 5, which matches the width
                // LongPutSpreadStrategy uses below its bought put.
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Buy,
                OptionType = OptionSymbolType.Call,
                ATMPriceOffset = 0
            },
            new OptionStrategyStructureItem
            {
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Sell,
                OptionType = OptionSymbolType.Call,
                ATMPriceOffset = 1
            }
        ],
        Rule = new OptionStrategyStructureRule
        {
            AllowedSymbolTypes = [OptionSymbolType.Call]
        }
    };

    public override OptionAnalyticsStrategyBase Clone() => new LongCallSpreadStrategy();
}
