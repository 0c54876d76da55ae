/*
 * Builds a fixed catalogue of predefined option strategies, grouped under the group-name constants
 * of OptionAnalyticsStrategyBase. The catalogue is built once in the constructor and exposed as a
 * dictionary from group name to a list of strategy instances, and nothing in this class changes it
 * afterwards.
 */
using System.Collections.Generic;
using OptionAnalyticsPanel.AdditionalScreens.Strategies.DefinedStrategies;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies
{
    /// <summary>
    /// Contains predefined option analytics strategies
    /// </summary>
    internal class OptionAnalyticsStrategyManager
    {
        /// <summary>
        /// Gets defined strategies
        /// </summary>
        public Dictionary<string, IList<OptionAnalyticsStrategyBase>> DefinedStrategies { get; private set; }

        /// <summary>
        /// Initializes a new instance of the option analytics strategy manager
        /// </summary>
        public OptionAnalyticsStrategyManager()
        {
            // Four groups are filled: up trend and down trend with twelve strategies each,
            // volatility based with ten and arbitrage with four. The Custom and Hidden constants
            // get no entry, so looking either of them up through the indexer throws
            // KeyNotFoundException. The list order here is the order of the initializers, and each
            // manager creates its own new strategy instances, so separate managers never share
            // strategy objects.
            this.DefinedStrategies = new Dictionary<string, IList<OptionAnalyticsStrategyBase>>()
            {
                {
                    OptionAnalyticsStrategyBase.UP_TRENG_GROUP, new List<OptionAnalyticsStrategyBase>
                    {
                        new LongCallStrategy(),
                        new ShortNakedPutStrategy(),
                        new ShortPutSpreadStrategy(),
                        new LongCallSpreadStrategy(),
                        new LongCallBackspreadStrategy(),
                        new LongCallCollarStrategy(),
                        new CoveredCallStrategy(),
                        new CoveredStrangleLongStrategy(),
                        new CoveredStraddleLongStrategy(),
                        new SyntheticLongCallStrategy(),
                        new UnderlyingRepairLongStrategy(),
                        new SyntheticLongUnderlyingStrategy()
                    }
                },                
                {
                    OptionAnalyticsStrategyBase.DOWN_TRENG_GROUP, new List<OptionAnalyticsStrategyBase>
                    {
                        new LongPutStrategy(),
                        new ShortCallSpreadStrategy(),
                        new LongPutSpreadStrategy(),
                        new CoveredPutStrategy(),
                        new SyntheticLongPutStrategy(),
                        new LongPutBackspreadStrategy(),
                        new SyntheticShortUnderlyingStrategy(),
                        new CoveredStrangleShortStrategy(),
                        new CoveredStraddleShortStrategy(),
                        new LongPutCollarStrategy(),
                        new UnderlyingRepairShortStrategy(),
                        new ShortNakedCallStrategy()
                    }
                },
                {
                    OptionAnalyticsStrategyBase.VOLATILITY_BASED_TRENG_GROUP, new List<OptionAnalyticsStrategyBase>
                    {
                        new ShortStraddleStrategy(),
                        new LongStraddleStrategy(),
                        new ShortStrangleStrategy(),
                        new LongStrangleStrategy(),
                        new ShortCondorStrategy(),
                        new LongCondorStrategy(),
                        new LongCallButterflyStrategy(),
                        new LongPutButterflyStrategy(),       
                        new ShortCallButterflyStrategy(),       
                        new ShortPutButterflyStrategy(),       
                    }
                },
                {
                    OptionAnalyticsStrategyBase.ARBITRAGE_GROUP, new List<OptionAnalyticsStrategyBase>
                    {
                        new LongBoxSpreadStrategy(),
                        new ShortBoxSpreadStrategy(),
                        new ConversionStrategy(),
                        new ReversalStrategy(),
                    }
                },
                
            };
        }
    }    
}
