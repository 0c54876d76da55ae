/*
 * Describes a call butterfly listed under VOLATILITY_BASED_TRENG_GROUP, with three call legs: two
 * bought wings around a doubled sold middle. Name, text, image and structure are recomputed on
 * each read, and Clone builds a fresh instance, so no state passes between copies.
 */
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies;

internal class LongCallButterflyStrategy : OptionAnalyticsStrategyBase
{
    public override string Name => "Long call butterfly";
    public override string GroupName => VOLATILITY_BASED_TRENG_GROUP;
    public override string RelativeImagePath => Path.Combine("images/opStrategyImages/", "longCallButterfly.png");
    public override string Description =>
        "The butterfly spread is a neutral strategy that is a combination of a bull spread and a bear spread. It is a limited profit, limited risk options strategy. There are 3 striking prices involved in a butterfly spread and it can be constructed using calls or puts."
        ;
    /// <summary>
    /// In Definition, -2 Call X2 corresponds to the middle leg's Sell with quantity 2.
    /// </summary>
    public override OptionStrategyStructure Structure => new OptionStrategyStructure
    {
        Definition = "+1 Call strike X1, -2 Call X2, +1 Call strike X3",
        Legs =
        [
            new OptionStrategyStructureItem
            {
                // The wings sit at offsets -5 and +5, symmetric around the middle leg, which
                // leaves ATMPriceOffset unset. The bought quantities 1 + 1 equal the 2 sold, so
                // the call count nets to zero.
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Buy,
                OptionType = OptionSymbolType.Call,
                ATMPriceOffset = -5
            },
            new OptionStrategyStructureItem
            {
                Quantity = 2,
                Side = TradingPlatform.BusinessLayer.Side.Sell,
                OptionType = OptionSymbolType.Call
            },
            new OptionStrategyStructureItem
            {
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Buy,
                OptionType = OptionSymbolType.Call,
                ATMPriceOffset = 5
            }
        ],
        Rule = new OptionStrategyStructureRule
        {
            AllowedSymbolTypes = [OptionSymbolType.Call],
        }
    };

    public override OptionAnalyticsStrategyBase Clone() => new LongCallButterflyStrategy();
}
