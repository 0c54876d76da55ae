/*
 * Describes a put collar under DOWN_TRENG_GROUP: one unit of the underlier sold, a put sold at
 * offset 0 and a call bought at offset 5. Each member is computed on read and Clone returns a new
 * instance, so copies share nothing.
 */
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies;

internal class LongPutCollarStrategy : OptionAnalyticsStrategyBase
{
    public override string Name => "Long put collar";
    public override string GroupName => DOWN_TRENG_GROUP;
    public override string RelativeImagePath => Path.Combine("images/opStrategyImages/", "longPutCollar.png");
    public override string Description =>
        "\u200B\u200BA collar is an options trading strategy that is constructed by holding shares of the underlying stock while simultaneously buying protective puts and selling call options against that holding.";
    public override OptionStrategyStructure Structure => new OptionStrategyStructure
    {
        Definition = "-1 Lot Underlying, -1 Put strike X1, +1 Call strike X2",
        Legs =
        [
            new OptionStrategyStructureItem
            {
                // Every side here is the reverse of LongCallCollarStrategy, and the call sits five
                // offset steps above the put rather than one. The underlier leg has no offset.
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
            AllowedSymbolTypes = [OptionSymbolType.Put, OptionSymbolType.Call],
        }
    };

    /// <summary>
    /// No fields exist, so Clone has nothing to copy.
    /// </summary>
    public override OptionAnalyticsStrategyBase Clone() => new LongPutCollarStrategy();
}
