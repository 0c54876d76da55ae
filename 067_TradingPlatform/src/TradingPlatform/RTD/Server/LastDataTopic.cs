/*
 * Supplies the symbol's Last price; LastTradeDataTopic resends it on every new trade and every new
 * day bar.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Server;

internal sealed class LastDataTopic : LastTradeDataTopic
{
	public LastDataTopic(int topicId, Action<RtdMessageDataBase> messageSender, string symbolName, string connectionName)
		: base(topicId, messageSender, symbolName, connectionName)
	{
	}

	protected override double GetValue()
	{
		return symbol.Last;
	}
}
