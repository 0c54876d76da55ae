/*
 * Describes a covered put for the option analytics strategy list. It supplies fixed display text,
 * an image path and a structure of two sold legs: one unit of the underlier and one put at offset
 * 0. Every member is computed on read, so the type carries no state, and Clone just builds a fresh
 * instance that returns the same values.
 */
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies;

internal class CoveredPutStrategy : OptionAnalyticsStrategyBase
{
    public override string Name => "Covered put";
    public override string GroupName => DOWN_TRENG_GROUP;
    public override string RelativeImagePath => Path.Combine("images/opStrategyImages/", "coveredPut.png");
    public override string Description =>
        "\u200B\u200B\u200BWriting covered puts is a bearish options trading strategy involving the writing of put options while shorting the obligated shares of the underlying\u200B."
        ;
    public override OptionStrategyStructure Structure => new OptionStrategyStructure
    {
        Definition = "\u200B-1 Lot Underlying, -1 Put strike",
        Legs =
        [
            new OptionStrategyStructureItem
            {
                // Quantity stays positive. The Sell side supplies the minus sign written as -1 in
                // Definition, for this leg and for the put alike.
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Sell,
                OptionType = OptionSymbolType.Underlier
            },
            new OptionStrategyStructureItem
            {
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Sell,
                OptionType = OptionSymbolType.Put,
                ATMPriceOffset = 0
            }
        ],
        Rule = new OptionStrategyStructureRule
        {
            AllowedSymbolTypes = new OptionSymbolType[1]
        }
    };

    public override OptionAnalyticsStrategyBase Clone() => new CoveredPutStrategy();
}
