/*
 * Reads the size at zero-based index level on the aggregated ask side of the depth of market. For
 * example, with only two ask levels, level 2 yields NaN.
 */
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Server;

internal sealed class AskLevelSizeDataTopic : Level2DataTopic
{
	public AskLevelSizeDataTopic(int topicId, Action<RtdMessageDataBase> messageSender, string symbolName, int level, string connectionName)
		: base(topicId, messageSender, symbolName, connectionName, level)
	{
	}

	protected override double GetValue()
	{
		return symbol.DepthOfMarket.GetDepthOfMarketAggregatedCollections().Asks.ElementAtOrDefault(level)?.Size ?? double.NaN;
	}
}
