/*
 * Reports the symbol's Open value through the day-bar topic base; Create in RtdDataProvider
 * returns it for one of the symbol field names.
 */
using System;
using TradingPlatform.RTD.Protocol;

namespace RtdProviders
{

	internal sealed class OpenPriceProvider: TradingPlatform.RTD.Server.DayBarDataTopic
	{

		public OpenPriceProvider(int topicId, Action<RtdMessageDataBase> sendMessage, string symbolId, string connectionName)
			: base(topicId, sendMessage, symbolId, connectionName) { }

		protected override double GetValue()
		{
			return symbol.Open;
		}

	}
}
