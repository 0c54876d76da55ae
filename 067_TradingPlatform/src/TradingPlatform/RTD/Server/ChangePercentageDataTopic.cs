/*
 * Publishes the symbol's ChangePercentage and resends it on every day bar. It also resends on each
 * trade or on each quote, depending on whether the symbol's history type is Last.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Server;

internal sealed class ChangePercentageDataTopic : SymbolDataTopic<double>
{
	public ChangePercentageDataTopic(int topicId, Action<RtdMessageDataBase> messageSender, string symbolName, string connectionName)
		: base(topicId, messageSender, symbolName, connectionName)
	{
	}

	protected override double GetValue()
	{
		return symbol.ChangePercentage;
	}

	protected override void Subscribe()
	{
		if (symbol.HistoryType == HistoryType.Last)
		{
			symbol.NewLast += OnNewLast;
		}
		else
		{
			symbol.NewQuote += OnNewQuote;
		}
		symbol.NewDayBar += OnNewDayBar;
	}

	protected override void Unsubscribe()
	{
		// Detaches from both NewLast and NewQuote, so it need not know which of the two Subscribe
		// picked.
		symbol.NewLast -= OnNewLast;
		symbol.NewQuote -= OnNewQuote;
		symbol.NewDayBar -= OnNewDayBar;
	}

	private void OnNewQuote(Symbol sender, Quote quote)
	{
		SendUpdate();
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
