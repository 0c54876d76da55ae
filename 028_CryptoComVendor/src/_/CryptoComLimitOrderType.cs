/*
 * Adds CryptoCom fields to new-order forms for the platform's limit order type. A trade-mode
 * selector starting at Spot appears only for crypto symbols, when the vendor supports margin
 * trading and the symbol's margin flag is set. Every new order also gets a boolean setting that
 * defaults to false.
 */
using System.Collections.Generic;
using CryptoComVendor.API.Enums;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;


namespace 넌
{
	class CryptoComLimitOrderType : LimitOrderType
	{
		readonly IMarginTrading vendor;

		public CryptoComLimitOrderType(IMarginTrading vendor, params TimeInForce[] allowedTimeInForce)
			: base(allowedTimeInForce)
		{
			this.vendor = vendor;
		}

		public override string Id => a.o.낗();

		public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
		{
			IList<SettingItem> settings = base.GetOrderSettings(parameters, formatSettings);
			// Any request other than a new order gets the base settings unchanged.
			if (parameters.Type != RequestType.NewOrder)
			{
				return settings;
			}
			if ((parameters.Symbol.SymbolType == SymbolType.CRYPTO) && vendor.SupportMarginTrading == true && OrderSettingsHelper.IsMarginTradingEnabled(parameters.Symbol))
			{
				OrderSettingsHelper.AddTradeModeSetting(settings, CryptoComTradeMode.Spot, 0);
			}

			OrderSettingsHelper.AddBooleanSetting(settings, false, 0);

			return settings;
		}
	}
}
