using System;
using TradingPlatform.RTD.Protocol;

namespace 낿
{

	/// <summary>
	/// Reports the trade count through the 넃 base.
	/// </summary>
	internal sealed class TradesProvider: 넃
	{

		public TradesProvider(int topicId, Action<RtdMessageDataBase> sendMessage, string symbolId, string connectionName)
			: base(topicId, sendMessage, symbolId, connectionName) { }

		protected override double 낿()
		{
			return 냼낦.Trades;
		}

	}
}
