/*
 * Describes a call backspread built from calls only: one call sold at offset 0 and two bought at
 * offset 1, listed under UP_TRENG_GROUP. All members are computed on read, so instances hold no
 * state and Clone returns a fresh one.
 */
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies;

internal class LongCallBackspreadStrategy : OptionAnalyticsStrategyBase
{
    public override string Name => "Long call backspread";
    public override string GroupName => UP_TRENG_GROUP;
    public override string RelativeImagePath => Path.Combine("images/opStrategyImages/", "longCallBackspread.png");
    public override string Description =>
        "\u200BThe call backspread (reverse call ratio spread) is a bullish strategy in options trading that involves selling a number of call options and buying more call options of the same expiration date at a higher strike price.";
    public override OptionStrategyStructure Structure => new OptionStrategyStructure
    {
        Definition = "-1 Call strike X1, +2 Call strike X2",
        Legs =
        [
            new OptionStrategyStructureItem
            {
                // Selling 1 at offset 0 against buying 2 at offset 1 leaves one net bought call,
                // one offset step above the sold strike. The bought leg's quantity 2 matches +2 in
                // Definition.
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Sell,
                OptionType = OptionSymbolType.Call,
                ATMPriceOffset = 0
            },
            new OptionStrategyStructureItem
            {
                Quantity = 2,
                Side = TradingPlatform.BusinessLayer.Side.Buy,
                OptionType = OptionSymbolType.Call,
                ATMPriceOffset = 1
            }
        ],
        Rule = new OptionStrategyStructureRule
        {
            AllowedSymbolTypes = [OptionSymbolType.Call],
        }
    };

    public override OptionAnalyticsStrategyBase Clone() => new LongCallBackspreadStrategy();
}
