/*
 * Trailing stop order type with TPnSL usage and no time-in-force choices.
 */
using System;

using TradingPlatform.BusinessLayer;

namespace 냶;

internal class DeltaTrailingStopOrderType : TrailingStopOrderType
{
	public DeltaTrailingStopOrderType()
		: base(Array.Empty<TimeInForce>())
	{
		base.Usage = OrderTypeUsage.TPnSL;
	}
}
