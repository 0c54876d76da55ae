/*
 * Stop-limit order type that measures attached stop-loss and take-profit prices as offsets. For
 * new orders it adds extra settings.
 */
using System.Collections.Generic;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace 냶;

internal class DeltaStopLimitOrderType : StopLimitOrderType
{
	public DeltaStopLimitOrderType(params TimeInForce[] timeInForces)
		: base(timeInForces)
	{
		base.SLTPPriceMeasurement = PriceMeasurement.Offset;
	}

	public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
	{
		IList<SettingItem> orderSettings = base.GetOrderSettings(parameters, formatSettings);
		// Modify requests keep only the base settings. New orders get a post-only flag that starts
		// off, a reduce-only flag for non-crypto symbols only, and then a comment field.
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
