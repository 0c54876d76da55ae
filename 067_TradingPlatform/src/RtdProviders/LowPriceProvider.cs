/*
 * Reports the symbol's Low value through the day-bar topic base; Create in RtdDataProvider returns
 * it for one of the symbol field names.
 */
using System;
using TradingPlatform.RTD.Protocol;

namespace RtdProviders
{

	internal sealed class LowPriceProvider: TradingPlatform.RTD.Server.DayBarDataTopic
	{

		public LowPriceProvider(int topicId, Action<RtdMessageDataBase> sendMessage, string symbolId, string connectionName)
			: base(topicId, sendMessage, symbolId, connectionName) { }

		protected override double GetValue()
		{
			return symbol.Low;
		}

	}
}
