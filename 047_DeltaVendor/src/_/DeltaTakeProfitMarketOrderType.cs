/*
 * Take-profit market order type with TPnSL usage and no time-in-force choices. It derives from
 * LimitOrderType, and its Id and Name share one value.
 */
using System;

using TradingPlatform.BusinessLayer;

namespace 냶;

internal class DeltaTakeProfitMarketOrderType : LimitOrderType
{
	internal const string TakeProfitMarketId = "Take profit market";

	public override string Id => a.x.냕();

	public override string Name => a.x.냕();

	public DeltaTakeProfitMarketOrderType()
		: base(Array.Empty<TimeInForce>())
	{
		base.Usage = OrderTypeUsage.TPnSL;
	}
}
