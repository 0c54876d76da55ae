/*
 * Reports the symbol's Ticks value, sent again through the quote-driven base whenever a new quote
 * or day bar arrives.
 */
using System;
using TradingPlatform.RTD.Protocol;

namespace RtdProviders
{

	internal sealed class TicksProvider: QuoteDrivenValueProvider
	{

		public TicksProvider(int topicId, Action<RtdMessageDataBase> sendMessage, string symbolId, string connectionName)
			: base(topicId, sendMessage, symbolId, connectionName) { }

		protected override double GetValue()
		{
			return symbol.Ticks;
		}

	}
}
