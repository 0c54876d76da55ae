/*
 * Publishes the time of the symbol's last trade as a DateTime update. It resends only on NewLast,
 * unlike LastTradeDataTopic, which also reacts to day bars.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Server;

internal sealed class LastDateTimeDataTopic : SymbolDataTopic<DateTime>
{
	public LastDateTimeDataTopic(int topicId, Action<RtdMessageDataBase> messageSender, string symbolName, string connectionName)
		: base(topicId, messageSender, symbolName, connectionName)
	{
	}

	protected override DateTime GetValue()
	{
		return symbol.LastDateTime;
	}

	protected override void Subscribe()
	{
		symbol.NewLast += OnNewLast;
	}

	protected override void Unsubscribe()
	{
		symbol.NewLast -= OnNewLast;
	}

	private void OnNewLast(Symbol sender, Last last)
	{
		SendUpdate();
	}
}
