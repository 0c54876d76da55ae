/*
 * Describes a single bought put at offset 0 under DOWN_TRENG_GROUP. Name, text, image path and
 * structure are computed on each read, and Clone returns a new instance.
 */
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies;

internal class LongPutStrategy : OptionAnalyticsStrategyBase
{
    public override string Name => "Long put";
    public override string GroupName => DOWN_TRENG_GROUP;
    public override string RelativeImagePath => Path.Combine("images/opStrategyImages/", "longPut.png");
    public override string Description =>
        "\u200BThe long put option strategy is a basic strategy in options trading where the investor buy put options with the belief that the price of the underlying security will go significantly below the striking price before the expiration date."
        ;
    public override OptionStrategyStructure Structure => new OptionStrategyStructure
    {
        Definition = "+1 Put strike",
        Legs =
        [
            new OptionStrategyStructureItem
            {
                // Quantity 1 with Side Buy is the +1 in Definition. This leg is the put
                // counterpart of LongCallStrategy's single call.
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Buy,
                OptionType = OptionSymbolType.Put,
                ATMPriceOffset = 0
            }
        ],
        Rule = new OptionStrategyStructureRule
        {
            AllowedSymbolTypes = new OptionSymbolType[1]
        }
    };

    /// <summary>
    /// Clone copies nothing, since the type has no fields.
    /// </summary>
    public override OptionAnalyticsStrategyBase Clone() => new LongPutStrategy();
}
