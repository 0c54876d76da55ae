/*
 * Stop-loss limit order type with TPnSL usage and no time-in-force choices. Its Id and Name both
 * come from the same value.
 */
using System;

using TradingPlatform.BusinessLayer;

namespace 냶;

internal class DeltaStopLossLimitOrderType : StopOrderType
{
	internal const string StopLossLimitId = "Stop loss limit";

	public override string Id => a.x.냀();

	public override string Name => a.x.냀();

	public DeltaStopLossLimitOrderType()
		: base(Array.Empty<TimeInForce>())
	{
		base.Usage = OrderTypeUsage.TPnSL;
	}
}
