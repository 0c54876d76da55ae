/*
 * Reports the symbol's SpreadPercentage, sent again through the quote-driven base whenever a new
 * quote or day bar arrives.
 */
using System;
using TradingPlatform.RTD.Protocol;

namespace RtdProviders
{

	internal sealed class SpreadPercentageProvider: QuoteDrivenValueProvider
	{

		public SpreadPercentageProvider(int topicId, Action<RtdMessageDataBase> sendMessage, string symbolId, string connectionName)
			: base(topicId, sendMessage, symbolId, connectionName) { }

		protected override double GetValue()
		{
			return symbol.SpreadPercentage;
		}

	}
}
