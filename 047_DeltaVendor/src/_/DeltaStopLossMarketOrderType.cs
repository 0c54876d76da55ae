/*
 * Stop-loss market order type with TPnSL usage and no time-in-force choices. Its Id and Name both
 * come from the same value.
 */
using System;

using TradingPlatform.BusinessLayer;

namespace 냶;

internal class DeltaStopLossMarketOrderType : StopOrderType
{
	internal const string StopLossMarketId = "Stop loss market";

	public override string Id => a.x.냞();

	public override string Name => a.x.냞();

	public DeltaStopLossMarketOrderType()
		: base(Array.Empty<TimeInForce>())
	{
		base.Usage = OrderTypeUsage.TPnSL;
	}
}
