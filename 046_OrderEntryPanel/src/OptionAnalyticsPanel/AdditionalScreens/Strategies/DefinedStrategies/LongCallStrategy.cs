/*
 * Describes a single bought call at offset 0, grouped under UP_TRENG_GROUP, with calls as the only
 * allowed symbol type. Every member is computed on read, and Clone returns a new instance.
 */
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies;

internal class LongCallStrategy : OptionAnalyticsStrategyBase
{
    public override string Name => "Long call";
    public override string GroupName => UP_TRENG_GROUP;
    public override string RelativeImagePath => Path.Combine("images/opStrategyImages/", "longCall.png");
    public override string Description =>
        "The options trader employing the long call strategy believes that the underlying will rise significantly above the call strike price within the period of time until expiration";
    /// <summary>
    /// A fresh structure is allocated on each read.
    /// </summary>
    public override OptionStrategyStructure Structure => new OptionStrategyStructure
    {
        Definition = "+1 Call",
        Legs =
        [
            new OptionStrategyStructureItem
            {
                // With only one leg, Definition carries no strike label. Quantity 1 with Side Buy
                // gives the +1.
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Buy,
                OptionType = OptionSymbolType.Call,
                ATMPriceOffset = 0
            }
        ],
        Rule = new OptionStrategyStructureRule
        {
            AllowedSymbolTypes = [OptionSymbolType.Call]
        }
    };

    public override OptionAnalyticsStrategyBase Clone() => new LongCallStrategy();
}
