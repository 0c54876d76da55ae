using System;
using System.Collections.Concurrent;
using TradingPlatform.RTD;
using TradingPlatform.RTD.Protocol;
using TradingPlatform.BusinessLayer;
using Protocol = TradingPlatform.RTD.Protocol;
using TradingPlatform.BusinessLayer.Options;

namespace RtdProviders
{
	/// <summary>
	/// Base for option-derived values that refresh on quotes and price through one pricing model.
	/// </summary>
	internal abstract class OptionValueProviderBase: QuoteDrivenValueProvider
	{
		// Each provider builds its own Black-Scholes model at construction, so instances share
		// no model state. Set before the base constructor starts the first value's task.
		protected readonly PriceModel priceModel = PriceModel.CreateModel(PriceModels.Bs);

		public OptionValueProviderBase(int topicId, Action<RtdMessageDataBase> sendMessage, string symbolId, string connectionName)
			: base(topicId, sendMessage, symbolId, connectionName) { }

	}
}
