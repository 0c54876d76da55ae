/*
 * Limit order type that measures attached stop-loss and take-profit prices as offsets. For new
 * orders it extends the platform's settings list with extra options.
 */
using System.Collections.Generic;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace 냶;

internal class DeltaLimitOrderType : LimitOrderType
{
	public DeltaLimitOrderType(params TimeInForce[] timeInForces)
		: base(timeInForces)
	{
		base.SLTPPriceMeasurement = PriceMeasurement.Offset;
	}

	public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
	{
		IList<SettingItem> orderSettings = base.GetOrderSettings(parameters, formatSettings);
		// Modify requests get only the base settings. New orders add, in this order, a post-only
		// flag that starts off, a reduce-only flag for non-crypto symbols only, and then a comment
		// field.
		if (parameters.Type != RequestType.ModifyOrder)
		{
			DeltaOrderSettings.AddPostOnly(orderSettings, isPostOnly: false);
			if (parameters.Symbol.SymbolType != SymbolType.Crypto)
			{
				DeltaOrderSettings.AddReduceOnly(orderSettings);
			}

			DeltaOrderSettings.AddComment(orderSettings);
		}

		return orderSettings;
	}
}
