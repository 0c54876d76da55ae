/*
 * Market counterpart of the limit type: the base settings are returned as is when the symbol cache
 * call fails for parameters.SymbolId, otherwise the list gets the same trailing string.Empty call.
 * Unlike the limit type it makes no price-type or boolean calls, so instruments with a non-zero
 * SymbolType are treated differently only when they are 낣낫 swaps.
 */
using System.Collections.Generic;
using HuobiGlobalFullVendor.API;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace 낣
{
	internal class HuobiGlobalMarketOrderType : MarketOrderType
	{
		private readonly 낰.낰냨 symbolCache;

		public HuobiGlobalMarketOrderType(낰.낰냨 symbolCache, params TimeInForce[] allowedTimeInForce)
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
			// As in the limit type, margin mode is offered only when the swap supports both cross
			// and isolated, defaulting to isolated.
			if (instrument.SymbolType != 0 && instrument is 낣낫 swapInstrument && swapInstrument.SupportedMardinMode == HoubiGlobalUsdtSwapMaringMode.CrossAndIsolated)
			{
				낣낤.낿(orderSettings, HoubiGlobalDirevativeUsdtSwapMarginMode.Isolated, 0);
			}
			낣낤.낿(orderSettings, string.Empty, 0);
			return orderSettings;
		}
	}
}
