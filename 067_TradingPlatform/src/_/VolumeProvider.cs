using System;
using TradingPlatform.RTD.Protocol;

namespace 낿
{

	/// <summary>
	/// Reports traded volume through the 넃 base.
	/// </summary>
	internal sealed class VolumeProvider: 넃
	{

		public VolumeProvider(int topicId, Action<RtdMessageDataBase> sendMessage, string symbolId, string connectionName)
			: base(topicId, sendMessage, symbolId, connectionName) { }

		protected override double 낿()
		{
			return 냼낦.Volume;
		}

	}
}
