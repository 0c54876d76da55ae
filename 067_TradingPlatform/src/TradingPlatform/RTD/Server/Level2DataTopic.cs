/*
 * Abstract base for depth-of-market topics that holds a zero-based level index. Every NewLevel2
 * event resends the value whichever level changed, and each subclass reads its own level in
 * GetValue.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Server;

internal abstract class Level2DataTopic : SymbolDataTopic<double>
{
	protected readonly int level;

	public Level2DataTopic(int topicId, Action<RtdMessageDataBase> messageSender, string symbolName, string connectionName, int level)
		: base(topicId, messageSender, symbolName, connectionName)
	{
		this.level = level;
	}

	protected override void Subscribe()
	{
		symbol.NewLevel2 += OnNewLevel2;
	}

	protected override void Unsubscribe()
	{
		symbol.NewLevel2 -= OnNewLevel2;
	}

	private void OnNewLevel2(Symbol sender, Level2Quote level2, DOMQuote dom)
	{
		SendUpdate();
	}
}
