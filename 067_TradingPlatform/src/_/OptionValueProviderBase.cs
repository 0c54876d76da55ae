using System;
using System.Collections.Concurrent;
using TradingPlatform.RTD;
using TradingPlatform.RTD.Protocol;
using TradingPlatform.BusinessLayer;
using Protocol = TradingPlatform.RTD.Protocol;
using TradingPlatform.BusinessLayer.Options;

namespace 낿
{
	/// <summary>
	/// Base for option-derived values that refresh on quotes and price through one pricing model.
	/// </summary>
	internal abstract class OptionValueProviderBase: QuoteDrivenValueProvider
	{
		protected readonly PriceModel priceModel;

		public OptionValueProviderBase(int topicId, Action<RtdMessageDataBase> sendMessage, string symbolId, string connectionName)
			: base(topicId, sendMessage, symbolId, connectionName)
		{
			// Each provider builds its own Black-Scholes model at construction, so instances share
			// no model state.
			priceModel = PriceModel.CreateModel(PriceModels.Bs);
		}

	}
}
