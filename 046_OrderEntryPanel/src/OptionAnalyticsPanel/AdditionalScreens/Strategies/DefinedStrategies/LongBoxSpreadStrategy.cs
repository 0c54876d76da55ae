using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies;

/// <summary>
/// Four-leg box spread in the arbitrage group.
/// </summary>
internal class LongBoxSpreadStrategy : OptionAnalyticsStrategyBase
{
    public override string Name => "Long box spread";
    public override string GroupName => ARBITRAGE_GROUP;
    public override string RelativeImagePath => Path.Combine("images/opStrategyImages/", "longBoxSpread.png");
    public override string Description =>
        "The box spread, or long box, is a common arbitrage strategy that involves buying a bull call spread together with the corresponding bear put spread, with both vertical spreads having the same strike prices and expiration dates."
        ;
    /// <summary>
    /// The call pair and the put pair both span offsets 0 to +5, so both verticals are 5
    /// offset steps wide. Changing one width without the other alters the box's fixed payoff
    /// structure.
    /// </summary>
    public override OptionStrategyStructure Structure => new OptionStrategyStructure
    {
        Definition = "+1 Call strike X1, -1 Call strike X2, +1 Put strike X3, -1 Put strike X4",
        Legs =
        [
            new OptionStrategyStructureItem
            {
                // This leg sets no offset, so it takes the item default. For the spreads to have
                // the widths stated above, that default must be the at-the-money strike.
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Buy,
                OptionType = OptionSymbolType.Call
            },
            new OptionStrategyStructureItem
            {
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Sell,
                OptionType = OptionSymbolType.Call,
                ATMPriceOffset = 5
            },
            new OptionStrategyStructureItem
            {
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Buy,
                OptionType = OptionSymbolType.Put,
                ATMPriceOffset = 5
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
            AllowedSymbolTypes = [OptionSymbolType.Call, OptionSymbolType.Put],
            // Puts take the calls' anchor, so both pairs sit on the same strikes when the ATM
            // price falls between two strikes.
            UseSameATMPrice = true
        }
    };

    public override OptionAnalyticsStrategyBase Clone() => new LongBoxSpreadStrategy();
}
