/*
 * Uses the same depth lookup as the bid price provider, but reports the size of the bid at index
 * level.
 */
using System;
using System.Linq;
using TradingPlatform.RTD.Protocol;

namespace RtdProviders
{

    internal sealed class BidLevelSizeProvider: TradingPlatform.RTD.Server.Level2DataTopic
    {

        public BidLevelSizeProvider(int topicId, Action<RtdMessageDataBase> sendMessage, string symbolId, int level, string connectionName)
            : base(topicId, sendMessage, symbolId, connectionName, level) { }

        protected override double GetValue()
        {
            // A level beyond the available bids, or an empty bid side, gives NaN rather than an
            // exception.
            return symbol.DepthOfMarket.GetDepthOfMarketAggregatedCollections(null).Bids.ElementAtOrDefault(level)?.Size ?? double.NaN;
        }

    }
}
