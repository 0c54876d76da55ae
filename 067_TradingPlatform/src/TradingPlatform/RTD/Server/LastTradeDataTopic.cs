/*
 * Abstract base for trade-driven topics: a new trade or a new day bar makes SendUpdate read the
 * subclass's GetValue again and send it, so the value follows either source.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Server;

internal abstract class LastTradeDataTopic : SymbolDataTopic<double>
{
	public LastTradeDataTopic(int topicId, Action<RtdMessageDataBase> messageSender, string symbolName, string connectionName)
		: base(topicId, messageSender, symbolName, connectionName)
	{
	}

	protected override void Subscribe()
	{
		symbol.NewLast += OnNewLast;
		symbol.NewDayBar += OnNewDayBar;
	}

	protected override void Unsubscribe()
	{
		symbol.NewLast -= OnNewLast;
		symbol.NewDayBar -= OnNewDayBar;
	}

	private void OnNewLast(Symbol sender, Last last)
	{
		SendUpdate();
	}

	private void OnNewDayBar(Symbol sender, DayBar dayBar)
	{
		SendUpdate();
	}
}
