/*
 * Create in RtdDataProvider returns this provider for one of the symbol field names, and GetValue
 * reads symbol.Volume directly each time it is called.
 */
using System;
using TradingPlatform.RTD.Protocol;

namespace RtdProviders
{

	/// <summary>
	/// Reports traded volume through the last-trade base.
	/// </summary>
	internal sealed class VolumeProvider: TradingPlatform.RTD.Server.LastTradeDataTopic
	{

		public VolumeProvider(int topicId, Action<RtdMessageDataBase> sendMessage, string symbolId, string connectionName)
			: base(topicId, sendMessage, symbolId, connectionName) { }

		protected override double GetValue()
		{
			return symbol.Volume;
		}

	}
}
