/*
 * Defines the long underlying repair option strategy as data for the strategies screen: display
 * name, group, image and description, plus a structure of three legs. The legs are buying one lot
 * of the underlying, buying one call at the at-the-money offset and selling two calls at a higher
 * offset. A rule limits the allowed option symbol types to calls. Clone returns a fresh instance,
 * since the class keeps no state of its own.
 */
using System.Collections.Generic;
using System.IO;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies
{
    /// <summary>
    /// Defined option strategy - Underlyng repair strategy (Long)
    /// </summary>
    internal class UnderlyingRepairLongStrategy : OptionAnalyticsStrategyBase
    {
        public override string Name { get { return "Underlying repair strategy"; } }
        public override string GroupName { get { return UP_TRENG_GROUP; } }
        /// <summary>
        /// The image path is relative, built from the strategy images folder and the file name.
        /// </summary>
        public override string RelativeImagePath { get { return Path.Combine("images/opStrategyImages/", "underlyingRepairStrategy.png"); } }
        public override string Description { get { return "\u200B\u200BThe stock repair strategy is used as an alternative strategy to recover from a loss after a long stock position has suffered from a drop in the stock price."; } }

        public override OptionStrategyStructure Structure
        {
            get
            {
                // A new structure is built on every access, so a caller that changes the returned
                // legs does not affect later reads.
                return new OptionStrategyStructure()
                {
                    Definition = "\u200B+1 Lot \u200BUnderlying\u200B,\u200B +1 Call strike X1, -2 Call strike X2",

                    Legs = new List<OptionStrategyStructureItem>()
                    {
                        new OptionStrategyStructureItem()
                        {
                            // The first leg is the underlying itself, so it sets no strike offset.
                            // The call legs carry offset 0 for strike X1 and offset 5 for strike
                            // X2 in the definition text.
                            Quantity = 1,
                            Side = Side.Buy,
                            OptionType = OptionSymbolType.Underlier,
                        },
                        new OptionStrategyStructureItem()
                        {
                            Quantity = 1,
                            Side = Side.Buy,
                            OptionType = OptionSymbolType.Call,
                            ATMPriceOffset = 0
                        },
                        new OptionStrategyStructureItem()
                        {
                            Quantity = 2,
                            Side = Side.Sell,
                            OptionType = OptionSymbolType.Call,
                            ATMPriceOffset = 5
                        },
                    },

                    Rule = new OptionStrategyStructureRule()
                    {
                        AllowedSymbolTypes = new OptionSymbolType[] { OptionSymbolType.Call }
                    }
                };
            }
        }

        /// <summary>
        /// No fields are shared, so a new object is an exact copy.
        /// </summary>
        public override OptionAnalyticsStrategyBase Clone()
        {
            return new UnderlyingRepairLongStrategy();
        }
    }
}
