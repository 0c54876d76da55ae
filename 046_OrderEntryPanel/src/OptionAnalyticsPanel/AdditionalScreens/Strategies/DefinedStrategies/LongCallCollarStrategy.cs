/*
 * Describes a long call collar in UP_TRENG_GROUP: one unit of the underlier bought, a put bought
 * at offset 0 and a call sold at offset 1. Every member is an expression recomputed on read, so
 * the type keeps no state and Clone just returns a new instance.
 */
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies;

internal class LongCallCollarStrategy : OptionAnalyticsStrategyBase
{
    public override string Name => "Long call collar";
    public override string GroupName => UP_TRENG_GROUP;
    public override string RelativeImagePath => Path.Combine("images/opStrategyImages/", "longCallCollar.png");
    public override string Description =>
        "\u200BA collar is an options trading strategy that is constructed by holding shares of the underlying stock while simultaneously buying protective puts and selling call options against that holding."
        ;
    public override OptionStrategyStructure Structure => new OptionStrategyStructure
    {
        Definition = "\u200B+1 Lot \u200BUnderlying\u200B,\u200B +1 Put strike X1, -1 Call strike X2",
        Legs =
        [
            new OptionStrategyStructureItem
            {
                // The underlier leg sets no ATMPriceOffset. Only the put and the call are placed
                // by offset, at 0 and 1, so they sit one step apart with the call above.
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Buy,
                OptionType = OptionSymbolType.Underlier
            },
            new OptionStrategyStructureItem
            {
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Buy,
                OptionType = OptionSymbolType.Put,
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
            AllowedSymbolTypes = [OptionSymbolType.Call, OptionSymbolType.Put],
        }
    };

    /// <summary>
    /// Clone copies nothing, since there are no fields to copy.
    /// </summary>
    public override OptionAnalyticsStrategyBase Clone() => new LongCallCollarStrategy();
}
