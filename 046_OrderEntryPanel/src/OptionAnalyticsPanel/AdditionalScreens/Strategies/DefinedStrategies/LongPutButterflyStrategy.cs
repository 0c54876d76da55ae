/*
 * Describes a put butterfly under VOLATILITY_BASED_TRENG_GROUP that mirrors the call butterfly
 * with puts: bought wings at -5 and +5 around two sold puts. Members are computed on every read,
 * so nothing is stored and Clone only creates a fresh instance.
 */
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies;

internal class LongPutButterflyStrategy : OptionAnalyticsStrategyBase
{
    public override string Name => "Long put butterfly";
    public override string GroupName => VOLATILITY_BASED_TRENG_GROUP;
    public override string RelativeImagePath => Path.Combine("images/opStrategyImages/", "longPutButterfly.png");
    public override string Description =>
        "The butterfly spread is a neutral strategy that is a combination of a bull spread and a bear spread. It is a limited profit, limited risk options strategy. There are 3 striking prices involved in a butterfly spread and it can be constructed using calls or puts."
        ;
    /// <summary>
    /// In Definition, -2 Put X2 corresponds to the middle leg's Sell with quantity 2.
    /// </summary>
    public override OptionStrategyStructure Structure => new OptionStrategyStructure
    {
        Definition = "+1 Put strike X1, -2 Put X2, +1 Put strike X3",
        Legs =
        [
            new OptionStrategyStructureItem
            {
                // The bought quantities 1 + 1 match the 2 sold in the middle leg, which leaves
                // ATMPriceOffset unset. The put count therefore nets to zero, and the wings stay
                // equally wide at five steps each.
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Buy,
                OptionType = OptionSymbolType.Put,
                ATMPriceOffset = -5
            },
            new OptionStrategyStructureItem
            {
                Quantity = 2,
                Side = TradingPlatform.BusinessLayer.Side.Sell,
                OptionType = OptionSymbolType.Put
            },
            new OptionStrategyStructureItem
            {
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Buy,
                OptionType = OptionSymbolType.Put,
                ATMPriceOffset = 5
            }
        ],
        Rule = new OptionStrategyStructureRule
        {
            AllowedSymbolTypes = new OptionSymbolType[1]
        }
    };

    public override OptionAnalyticsStrategyBase Clone() => new LongPutButterflyStrategy();
}
