/*
 * Describes the short covered straddle: the underlier, a put and a call, each sold in quantity 1
 * and grouped under DOWN_TRENG_GROUP. Like its long counterpart, it sets UseSameATMPrice on the
 * rule and leaves ATMPriceOffset unset on all three legs. Every member is computed on read, so
 * Clone only builds a new instance.
 */
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies;

internal class CoveredStraddleShortStrategy : OptionAnalyticsStrategyBase
{
    public override string Name => "Covered straddle";
    public override string GroupName => DOWN_TRENG_GROUP;
    public override string RelativeImagePath => Path.Combine("images/opStrategyImages/", "coveredStraddle.png");
    public override string Description =>
        "The covered straddle is a bullish strategy in options trading that involves the simultaneous selling of equal number of  puts and calls of the same underlying stock, striking price and expiration date while owning the underlying stock. Note that only the call options are covered.";
    /// <summary>
    /// A new structure is built on every read, so changes to a returned object do not persist.
    /// </summary>
    public override OptionStrategyStructure Structure => new OptionStrategyStructure
    {
        Definition = "-1 Lot Underlying, -1 Put strike X1, -1 Call strike X2",
        Legs =
        [
            new OptionStrategyStructureItem
            {
                // All three legs use Sell with quantity 1, matching the three -1 entries in
                // Definition.
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Sell,
                OptionType = OptionSymbolType.Underlier
            },
            new OptionStrategyStructureItem
            {
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Sell,
                OptionType = OptionSymbolType.Put
            },
            new OptionStrategyStructureItem
            {
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Sell,
                OptionType = OptionSymbolType.Call
            }
        ],
        Rule = new OptionStrategyStructureRule
        {
            AllowedSymbolTypes = [OptionSymbolType.Put, OptionSymbolType.Call],
            UseSameATMPrice = true
        }
    };

    public override OptionAnalyticsStrategyBase Clone() => new CoveredStraddleShortStrategy();
}
