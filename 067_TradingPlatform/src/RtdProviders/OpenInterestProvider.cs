using System;
using TradingPlatform.RTD.Protocol;

namespace RtdProviders
{

	/// <summary>
	/// Reports the instrument's open interest through the last-trade base.
	/// </summary>
	internal sealed class OpenInterestProvider: TradingPlatform.RTD.Server.LastTradeDataTopic
	{

		public OpenInterestProvider(int topicId, Action<RtdMessageDataBase> sendMessage, string symbolId, string connectionName)
			: base(topicId, sendMessage, symbolId, connectionName) { }

		protected override double GetValue()
		{
			// The double return means an integral count is widened to a floating value.
			return symbol.OpenInterest;
		}

	}
}
