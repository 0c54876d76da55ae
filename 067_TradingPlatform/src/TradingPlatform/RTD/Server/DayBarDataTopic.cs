/*
 * Abstract base for topics whose value changes only with the daily bar: each NewDayBar event makes
 * SendUpdate read the subclass's GetValue and send it.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Server;

internal abstract class DayBarDataTopic : SymbolDataTopic<double>
{
	public DayBarDataTopic(int topicId, Action<RtdMessageDataBase> messageSender, string symbolName, string connectionName)
		: base(topicId, messageSender, symbolName, connectionName)
	{
	}

	protected override void Subscribe()
	{
		symbol.NewDayBar += OnNewDayBar;
	}

	protected override void Unsubscribe()
	{
		symbol.NewDayBar -= OnNewDayBar;
	}

	private void OnNewDayBar(Symbol sender, DayBar dayBar)
	{
		SendUpdate();
	}
}
