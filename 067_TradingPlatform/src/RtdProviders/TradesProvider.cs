using System;
using TradingPlatform.RTD.Protocol;

namespace RtdProviders
{

	/// <summary>
	/// Reports the trade count through the last-trade base.
	/// </summary>
	internal sealed class TradesProvider: TradingPlatform.RTD.Server.LastTradeDataTopic
	{

		public TradesProvider(int topicId, Action<RtdMessageDataBase> sendMessage, string symbolId, string connectionName)
			: base(topicId, sendMessage, symbolId, connectionName) { }

		protected override double GetValue()
		{
			return symbol.Trades;
		}

	}
}
