/*
 * Extends the platform's market order type so that a new-order form for a crypto symbol gains a
 * trade-mode selector starting at Spot. This happens only when the vendor supports margin trading
 * and the symbol's margin flag is set. Unlike the limit type, it adds no boolean setting.
 */
using System;
using System.Collections.Generic;
using CryptoComVendor.API.Enums;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;


namespace 넌
{
	class CryptoComMarketOrderType : MarketOrderType
	{
		readonly IMarginTrading vendor;

		public CryptoComMarketOrderType(IMarginTrading vendor, params TimeInForce[] allowedTimeInForce)
			: base(allowedTimeInForce)
		{
			this.vendor = vendor;
		}

		public override string Id => a.o.낙();


		public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
		{
			IList<SettingItem> settings = base.GetOrderSettings(parameters, formatSettings);
			if (parameters.Type != RequestType.NewOrder)
			{
				return settings;
			}
			if ((parameters.Symbol.SymbolType == SymbolType.CRYPTO) && vendor.SupportMarginTrading == true && OrderSettingsHelper.IsMarginTradingEnabled(parameters.Symbol))
			{
				OrderSettingsHelper.AddTradeModeSetting(settings, CryptoComTradeMode.Spot, 0);
			}

			return settings;
		}
	}
}
