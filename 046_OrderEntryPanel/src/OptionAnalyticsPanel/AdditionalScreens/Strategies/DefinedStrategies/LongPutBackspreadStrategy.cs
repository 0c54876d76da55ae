/*
 * Describes a put backspread under DOWN_TRENG_GROUP: one put sold at offset 0 and two bought at
 * offset -5. All members are computed on read, so the type holds no state and Clone returns a new
 * instance.
 */
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies;

internal class LongPutBackspreadStrategy : OptionAnalyticsStrategyBase
{
    public override string Name => "Long put backspread";
    public override string GroupName => DOWN_TRENG_GROUP;
    public override string RelativeImagePath => Path.Combine("images/opStrategyImages/", "longPutBackspread.png");
    public override string Description =>
        "\u200BThe put backspread (reverse put ratio spread) is a bearish strategy in options trading that involves selling a number of put options and buying more put options of the same underlying and expiration date at a lower strike price. "
        ;
    /// <summary>
    /// Each read allocates a new structure.
    /// </summary>
    public override OptionStrategyStructure Structure => new OptionStrategyStructure
    {
        Definition = "-1 Put strike X1, +2 Put strike X2",
        Legs =
        [
            new OptionStrategyStructureItem
            {
                // Selling 1 against buying 2 leaves one net bought put, placed five offset steps
                // below the sold one. The bought leg's quantity 2 matches +2 in Definition.
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Sell,
                OptionType = OptionSymbolType.Put,
                ATMPriceOffset = 0
            },
            new OptionStrategyStructureItem
            {
                Quantity = 2,
                Side = TradingPlatform.BusinessLayer.Side.Buy,
                OptionType = OptionSymbolType.Put,
                ATMPriceOffset = -5
            }
        ],
        Rule = new OptionStrategyStructureRule
        {
            AllowedSymbolTypes = new OptionSymbolType[1]
        }
    };

    public override OptionAnalyticsStrategyBase Clone() => new LongPutBackspreadStrategy();
}
