/*
 * Describes a put spread under DOWN_TRENG_GROUP: buy one put at offset 0 and sell one at offset
 * -5. Every member is computed on read, so Clone returns a fresh instance with identical values.
 */
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies;

internal class LongPutSpreadStrategy : OptionAnalyticsStrategyBase
{
    public override string Name => "Long put spread";
    public override string GroupName => DOWN_TRENG_GROUP;
    public override string RelativeImagePath => Path.Combine("images/opStrategyImages/", "longPutSpread.png");
    public override string Description =>
        "\u200B\u200BThe long put spread option trading strategy is employed when the options trader thinks that the price of the underlying asset will go down moderately in the near term.";
    public override OptionStrategyStructure Structure => new OptionStrategyStructure
    {
        Definition = "+1 Put strike X1, -1 Put strike X2",
        Legs =
        [
            new OptionStrategyStructureItem
            {
                // The sold put sits five offset steps below the bought one, so this spread is five
                // steps wide where LongCallSpreadStrategy uses one. Quantity 1 with Buy and with
                // Sell gives the +1 and -1 of Definition.
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Buy,
                OptionType = OptionSymbolType.Put,
                ATMPriceOffset = 0
            },
            new OptionStrategyStructureItem
            {
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Sell,
                OptionType = OptionSymbolType.Put,
                ATMPriceOffset = -5
            }
        ],
        Rule = new OptionStrategyStructureRule
        {
            AllowedSymbolTypes = new OptionSymbolType[1]
        }
    };

    public override OptionAnalyticsStrategyBase Clone() => new LongPutSpreadStrategy();
}
