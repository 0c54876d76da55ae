/*
 * Builds limit order settings by taking the base list and adjusting it for the instrument the
 * symbol cache yields for parameters.SymbolId. If that call returns false the base list comes back
 * unchanged, and every found instrument reaches the final string.Empty call before the list is
 * returned.
 */
using System.Collections.Generic;
using HuobiGlobalFullVendor.API;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace 낣
{
	internal class HuobiGlobalLimitOrderType : LimitOrderType
	{
		private readonly 낰.낰냨 symbolCache;

		public HuobiGlobalLimitOrderType(낰.낰냨 symbolCache, params TimeInForce[] allowedTimeInForce)
			: base(allowedTimeInForce)
		{
			this.symbolCache = symbolCache;
		}

		public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
		{
			IList<SettingItem> orderSettings = base.GetOrderSettings(parameters, formatSettings);
			낣낙 instrument;
			if (!symbolCache.낿(parameters.SymbolId, out instrument))
			{
				return orderSettings;
			}
			// Any non-zero SymbolType gets the OrderPrice price-type call and two further calls
			// passing false, while the Isolated margin-mode call is limited to 낣낫 swaps whose
			// SupportedMardinMode is CrossAndIsolated.
			if (instrument.SymbolType != 0)
			{
				낣낤.낿(orderSettings, true, HoubiGlobalDirevativePlaceOrderPriceType.OrderPrice, 0);
				if (instrument is 낣낫 swapInstrument && swapInstrument.SupportedMardinMode == HoubiGlobalUsdtSwapMaringMode.CrossAndIsolated)
				{
					낣낤.낿(orderSettings, HoubiGlobalDirevativeUsdtSwapMarginMode.Isolated, 0);
				}
				낣낤.낿(orderSettings, false, 0);
				낣낤.낒(orderSettings, false, 0);
			}
			낣낤.낿(orderSettings, string.Empty, 0);
			return orderSettings;
		}
	}
}
