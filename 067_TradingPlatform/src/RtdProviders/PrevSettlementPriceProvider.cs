/*
 * Reports the symbol's PrevSettlement value through the day-bar topic base; like the other day-bar
 * providers here, it keeps no state of its own.
 */
using System;
using TradingPlatform.RTD.Protocol;

namespace RtdProviders
{

	internal sealed class PrevSettlementPriceProvider: TradingPlatform.RTD.Server.DayBarDataTopic
	{

		public PrevSettlementPriceProvider(int topicId, Action<RtdMessageDataBase> sendMessage, string symbolId, string connectionName)
			: base(topicId, sendMessage, symbolId, connectionName) { }

		protected override double GetValue()
		{
			return symbol.PrevSettlement;
		}

	}
}
