/*
 * Reads the bid at index level from the symbol's aggregated depth-of-market bids and reports its
 * price. Create in RtdDataProvider builds it only with a level already checked to be non-negative.
 */
using System;
using System.Linq;
using System.Net.Sockets;
using System.Collections.Concurrent;
using TradingPlatform.RTD;
using TradingPlatform.RTD.Protocol;
using TradingPlatform.BusinessLayer;
using Protocol = TradingPlatform.RTD.Protocol;

namespace RtdProviders
{
    internal sealed class BidLevelPriceProvider: TradingPlatform.RTD.Server.Level2DataTopic
    {

        public BidLevelPriceProvider(int topicId, Action<RtdMessageDataBase> sendMessage, string symbolId, int level, string connectionName)
            : base(topicId, sendMessage, symbolId, connectionName, level) { }

        protected override double GetValue()
        {
            // Past the last bid, for example level 3 when there are three bids, this returns NaN
            // instead of throwing.
            return symbol.DepthOfMarket.GetDepthOfMarketAggregatedCollections(null).Bids.ElementAtOrDefault(level)?.Price ?? double.NaN;
        }

    }
}
