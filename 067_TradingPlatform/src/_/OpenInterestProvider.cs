using System;
using TradingPlatform.RTD.Protocol;

namespace 낿
{

	/// <summary>
	/// Reports the instrument's open interest through the 넃 base.
	/// </summary>
	internal sealed class OpenInterestProvider: 넃
	{

		public OpenInterestProvider(int topicId, Action<RtdMessageDataBase> sendMessage, string symbolId, string connectionName)
			: base(topicId, sendMessage, symbolId, connectionName) { }

		protected override double 낿()
		{
			// The double return means an integral count is widened to a floating value.
			return 냼낦.OpenInterest;
		}

	}
}
