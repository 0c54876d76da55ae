/*
 * Describes a condor under VOLATILITY_BASED_TRENG_GROUP built from four single-quantity legs. A
 * sold call and a sold put have no offset set, and each is paired with a bought leg five steps
 * further out: the call at +5 and the put at -5. Every member is computed on read, so instances
 * are stateless and Clone returns a new one.
 */
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies;

internal class LongCondorStrategy : OptionAnalyticsStrategyBase
{
    public override string Name => "Long condor";
    public override string GroupName => VOLATILITY_BASED_TRENG_GROUP;
    public override string RelativeImagePath => Path.Combine("images/opStrategyImages/", "longCondor.png");
    public override string Description =>
        "The condor option strategy is a limited risk, non-directional option trading strategy that is structured to earn a limited profit when the underlying security is perceived to have little volatility."
        ;
    public override OptionStrategyStructure Structure => new OptionStrategyStructure
    {
        Definition = "-1 Call strike X1, +1 Call X2, -1 Put strike X3, +1 Put strike X4",
        Legs =
        [
            new OptionStrategyStructureItem
            {
                // Each wing pairs a Sell with a Buy of equal quantity 1, so both the calls and the
                // puts net to zero contracts. The +5 and -5 offsets keep the two wings the same
                // width.
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Sell,
                OptionType = OptionSymbolType.Call
            },
            new OptionStrategyStructureItem
            {
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Buy,
                OptionType = OptionSymbolType.Call,
                ATMPriceOffset = 5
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
                Side = TradingPlatform.BusinessLayer.Side.Buy,
                OptionType = OptionSymbolType.Put,
                ATMPriceOffset = -5
            }
        ],
        Rule = new OptionStrategyStructureRule
        {
            AllowedSymbolTypes = [OptionSymbolType.Call, OptionSymbolType.Put],
        }
    };

    public override OptionAnalyticsStrategyBase Clone() => new LongCondorStrategy();
}
