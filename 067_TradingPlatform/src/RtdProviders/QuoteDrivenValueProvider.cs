/*
 * Base for providers whose value is sent again whenever the symbol raises a new quote or a new day
 * bar; subclasses supply only GetValue.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Protocol;

namespace RtdProviders
{

	internal abstract class QuoteDrivenValueProvider: TradingPlatform.RTD.Server.SymbolDataTopic<double>
	{

		public QuoteDrivenValueProvider(int topicId, Action<RtdMessageDataBase> sendMessage, string symbolId, string connectionName)
			: base(topicId, sendMessage, symbolId, connectionName) { }

		protected override void Subscribe()
		{
			symbol.NewQuote += OnNewQuote;
			symbol.NewDayBar += OnNewDayBar;
		}

		/// <summary>
		/// Unsubscribe must detach the same two handlers that Subscribe attached, or the symbol's
		/// events keep the provider reachable and keep triggering updates.
		/// </summary>
		protected override void Unsubscribe()
		{
			symbol.NewQuote -= OnNewQuote;
			symbol.NewDayBar -= OnNewDayBar;
		}

		/// <summary>
		/// Both handlers ignore their arguments and only call SendUpdate, so any quote or day bar
		/// triggers a send.
		/// </summary>
		private void OnNewQuote(Symbol symbol, Quote quote)
		{
			SendUpdate();
		}

		private void OnNewDayBar(Symbol symbol, DayBar dayBar)
		{
			SendUpdate();
		}

	}
}
