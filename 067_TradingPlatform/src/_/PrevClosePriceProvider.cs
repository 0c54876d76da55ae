using System;
using TradingPlatform.RTD.Protocol;

namespace 낿
{

	/// <summary>
	/// Reports the instrument's previous close price as held on the symbol.
	/// </summary>
	internal sealed class PrevClosePriceProvider: 냾
	{

		public PrevClosePriceProvider(int topicId, Action<RtdMessageDataBase> sendMessage, string symbolId, string connectionName)
			: base(topicId, sendMessage, symbolId, connectionName) { }

		protected override double 낿()
		{
			// The value is read fresh on each call and not cached here.
			return 냼낦.PrevClose;
		}

	}
}
