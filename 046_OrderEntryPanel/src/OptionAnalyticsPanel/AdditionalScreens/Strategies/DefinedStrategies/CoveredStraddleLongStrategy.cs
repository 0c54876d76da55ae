/*
 * Defines three covered strategies that each pair one unit of the underlier with one sold put and
 * one sold call. The straddle and one strangle buy the underlier and sit in UP_TRENG_GROUP; the
 * other strangle sells it and sits in DOWN_TRENG_GROUP. Each type only overrides computed members
 * of OptionAnalyticsStrategyBase, so nothing is stored or shared, and Clone hands back a new
 * instance that reads the same values. Only the straddle sets UseSameATMPrice on its rule, while
 * only the strangles set ATMPriceOffset 0 on their option legs.
 */
using System.IO;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies;

internal class CoveredStraddleLongStrategy : OptionAnalyticsStrategyBase
{
    /// <summary>
    /// CoveredStraddleShortStrategy reuses this name and image. The two differ in GroupName, in the
    /// side of the underlier leg and in the order of AllowedSymbolTypes.
    /// </summary>
    public override string Name => "Covered straddle";
    public override string GroupName => UP_TRENG_GROUP;
    public override string RelativeImagePath => Path.Combine("images/opStrategyImages/", "coveredStraddle.png");
    public override string Description =>
        "\u200B\u200BThe covered straddle is a bullish strategy in options trading that involves the simultaneous selling of equal number of  puts and calls of the same underlying stock, striking price and expiration date while owning the underlying stock. Note that only the call options are covered.";
    /// <summary>
    /// Each read of this property allocates a fresh structure. A caller that edits the returned
    /// legs or rule therefore does not change what later reads see.
    /// </summary>
    public override OptionStrategyStructure Structure => new OptionStrategyStructure
    {
        Definition = "\u200B+1 Lot Underlying\u200B,\u200B -1 Put strike X1, -1 Call strike X2",
        Legs =
        [
            new OptionStrategyStructureItem
            {
                // Quantities stay positive and Side carries the sign. Buy with 1 matches the +1
                // Lot Underlying in Definition, and each Sell with 1 matches a -1.
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Buy,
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
            AllowedSymbolTypes = [OptionSymbolType.Call, OptionSymbolType.Put],
            UseSameATMPrice = true
        }
    };

    /// <summary>
    /// Clone copies nothing because the type has no fields. The new instance returns exactly the
    /// values this one does.
    /// </summary>
    public override OptionAnalyticsStrategyBase Clone() => new CoveredStraddleLongStrategy();
}

/// <summary>
/// Sells the underlier where CoveredStrangleLongStrategy below buys it. It still shares that
/// class's name and image, so GroupName and the underlier side are what set the two apart.
/// </summary>
internal class CoveredStrangleShortStrategy : OptionAnalyticsStrategyBase
{
    public override string Name => "Covered strangle";
    public override string GroupName => DOWN_TRENG_GROUP;
    public override string RelativeImagePath => Path.Combine("images/opStrategyImages/", "coveredStrangle.png");
    public override string Description =>
        "\u200B\u200BThe covered combination, also known as the covered strangle, is a limited profit, unlimited risk strategy in options trading that involves selling equal number of out-of-the-money calls and puts of the same underlying security, strike price and expiration date while owning the underlying stock."
        ;
    /// <summary>
    /// Unlike the straddle above, both option legs set ATMPriceOffset to 0 explicitly, and the rule
    /// leaves UseSameATMPrice unset.
    /// </summary>
    public override OptionStrategyStructure Structure => new OptionStrategyStructure
    {
        Definition = "-1 Lot Underlying, -1 Put strike X1, -1 Call strike X2",
        Legs =
        [
            new OptionStrategyStructureItem
            {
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
                Side = TradingPlatform.BusinessLayer.Side.Sell,
                OptionType = OptionSymbolType.Call,
                ATMPriceOffset = 0
            }
        ],
        Rule = new OptionStrategyStructureRule
        {
            AllowedSymbolTypes = [OptionSymbolType.Put, OptionSymbolType.Call],
        }
    };

    public override OptionAnalyticsStrategyBase Clone() => new CoveredStrangleShortStrategy();
}

internal class CoveredStrangleLongStrategy : OptionAnalyticsStrategyBase
{
    public override string Name => "Covered strangle";
    public override string GroupName => UP_TRENG_GROUP;
    public override string RelativeImagePath => Path.Combine("images/opStrategyImages/", "coveredStrangle.png");
    public override string Description =>
        "\u200BThe covered combination, also known as the covered strangle, is a limited profit, unlimited risk strategy in options trading that involves selling equal number of out-of-the-money calls and puts of the same underlying security, strike price and expiration date while owning the underlying stock."
        ;
    /// <summary>
    /// Definition and Legs are separate literals. Flipping a leg's side or count here needs a
    /// matching edit to the string, for example changing +1 Lot to -1 Lot if the underlier leg
    /// becomes Sell.
    /// </summary>
    public override OptionStrategyStructure Structure => new OptionStrategyStructure
    {
        Definition = "+1 Lot \u200BUnderlying\u200B,\u200B -1 Put strike X1, -1 Call strike X2",
        Legs =
        [
            new OptionStrategyStructureItem
            {
                Quantity = 1,
                Side = TradingPlatform.BusinessLayer.Side.Buy,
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
                Side = TradingPlatform.BusinessLayer.Side.Sell,
                OptionType = OptionSymbolType.Call,
                ATMPriceOffset = 0
            }
        ],
        Rule = new OptionStrategyStructureRule
        {
            AllowedSymbolTypes = [OptionSymbolType.Call, OptionSymbolType.Put],
        }
    };

    public override OptionAnalyticsStrategyBase Clone() => new CoveredStrangleLongStrategy();
}
