/*
 * Take-profit limit order type with TPnSL usage and no time-in-force choices. Its Id and Name both
 * come from the same value.
 */
using System;

using TradingPlatform.BusinessLayer;

namespace 냶;

internal class DeltaTakeProfitLimitOrderType : LimitOrderType
{
	internal const string TakeProfitLimitId = "Take profit limit";

	public override string Id => a.x.낗();

	public override string Name => a.x.낗();

	public DeltaTakeProfitLimitOrderType()
		: base(Array.Empty<TimeInForce>())
	{
		base.Usage = OrderTypeUsage.TPnSL;
	}
}
