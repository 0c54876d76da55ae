#region Using directives

using System;
using System.Text.Json.Serialization;

using BybitV5API.API.REST;
using BybitV5API.Utils;

#endregion
namespace BybitV5API.API.Models;

/// <summary>
/// Represents a Bybit order
/// </summary>
public class BybitOrder : IBybitTradingObject<BybitCategory, string>, IBybitOrderBased
{
	#region Constants
	/// <summary>
	/// The exchange sends isLeverage as a string; "1" marks a spot margin order.
	/// </summary>
	private const string IS_SPOT_MARGIN = "1";
	#endregion

	#region Properties
	/// <summary>
	/// Order Id
	/// </summary>
	[JsonPropertyName("orderId")]
	public string Id { get; set; }

	/// <summary>
	/// Order link Id (alias)
	/// </summary>
	[JsonPropertyName("orderLinkId")]
	public string OrderLinkId { get; set; }

	/// <summary>
	/// Symbol Id
	/// </summary>
	[JsonPropertyName("symbol")]
	public string Symbol { get; set; }

	/// <summary>
	/// Current price
	/// </summary>
	[JsonPropertyName("price")]
	public double? Price { get; set; }

	/// <summary>
	/// Total order quantity
	/// </summary>
	[JsonPropertyName("qty")]
	public double? Qty { get; set; }

	/// <summary>
	/// Buy or sell
	/// </summary>
	[JsonPropertyName("side")]
	public BybitSide Side { get; set; }

	[JsonPropertyName("isLeverage")]
	public string IsLeverage { get; set; }
	/// <summary>
	/// False whenever isLeverage is missing or holds any value other than "1".
	/// </summary>
	public bool IsSpotMarginOrder => IsLeverage == IS_SPOT_MARGIN;

	/// <summary>
	/// Position index. Used to identify positions in different position modes
	/// </summary>
	[JsonPropertyName("positionIdx")]
	public BybitPositionIdx? PositionIdx { get; set; }

	/// <summary>
	/// Order status
	/// </summary>
	[JsonPropertyName("orderStatus")]
	public BybitOrderStatus? OrderStatus { get; set; }

	/// <summary>
	/// Cancel type
	/// </summary>
	[JsonPropertyName("cancelType")]
	public BybitCancelType? CancelType { get; set; }

	[JsonPropertyName("rejectReason")]
	public string RejectReason { get; set; }

	/// <summary>
	/// Average filled price
	/// </summary>
	[JsonPropertyName("avgPrice")]
	public double? AvgFilledPrice { get; set; }

	/// <summary>
	/// The remaining qty not executed
	/// </summary>
	[JsonPropertyName("leavesQty")]
	public double? LeavesQty { get; set; }

	/// <summary>
	/// The remaining value not executed
	/// </summary>
	[JsonPropertyName("leavesValue")]
	public double? LeavesValue { get; set; }

	/// <summary>
	/// Cumulative executed order qty
	/// </summary>
	[JsonPropertyName("cumExecQty")]
	public double? CumExecQty { get; set; }

	/// <summary>
	/// Cumulative executed order value
	/// </summary>
	[JsonPropertyName("cumExecValue")]
	public double? CumExecValue { get; set; }

	/// <summary>
	/// Cumulative executed trading fee
	/// </summary>
	[JsonPropertyName("cumExecFee")]
	public double? CumExecFee { get; set; }

	/// <summary>
	/// Time in force
	/// </summary>
	[JsonPropertyName("timeInForce")]
	public BybitTimeInForce? TimeInForce { get; set; }

	/// <summary>
	/// Order type
	/// </summary>
	[JsonPropertyName("orderType")]
	public BybitOrderType? OrderType { get; set; }

	/// <summary>
	/// Stop order type as stop loss or take profit. Can be used to filter
	/// take profit or stop loss orders
	/// </summary>
	[JsonPropertyName("stopOrderType")]
	public BybitStopOrderType? StopOrderType { get; set; }
	/// <summary>
	/// Partial variants count too, so partial TP/SL orders are treated like full ones.
	/// </summary>
	public bool IsTakeProfit =>
		StopOrderType is BybitStopOrderType.TakeProfit or BybitStopOrderType.PartialTakeProfit;
	public bool IsStopLoss =>
		StopOrderType is BybitStopOrderType.StopLoss or BybitStopOrderType.PartialStopLoss;
	public bool IsTrailingStop =>
		StopOrderType is BybitStopOrderType.TrailingStop;

	/// <summary>
	/// This is the trigger price in case of conditional orders
	/// </summary>
	[JsonPropertyName("triggerPrice")]
	public double? TriggerPrice { get; set; }

	/// <summary>
	/// The take profit price
	/// </summary>
	[JsonPropertyName("takeProfit")]
	public double? TakeProfit { get; set; }

	/// <summary>
	/// The stop loss price
	/// </summary>
	[JsonPropertyName("stopLoss")]
	public double? StopLoss { get; set; }
	/// <summary>
	/// The exchange may send 0 for an unset stop loss or take profit, so zero counts as absent
	/// here.
	/// </summary>
	public bool HasStopLoss => StopLoss.HasValue && StopLoss.Value != 0;
	public bool HasTakeProfit => TakeProfit.HasValue && TakeProfit.Value != 0;

	/// <summary>
	/// Take Profit trigger price type such as last price, mark price or index price
	/// </summary>
	[JsonPropertyName("tpTriggerBy")]
	public BybitTpSlTriggerType? TakeProfitTriggerBy { get; set; }

	/// <summary>
	/// Stop Loss trigger price type such as last price, mark price or index price
	/// </summary>
	[JsonPropertyName("slTriggerBy")]
	public BybitTpSlTriggerType? StopLossTriggerBy { get; set; }

	/// <summary>
	/// Using the ticker value at the time of order creation to help with conditional order trigger
	/// </summary>
	[JsonPropertyName("lastPriceOnCreated")]
	public double? LastPriceOnCreated { get; set; }

	/// <summary>
	/// true means your position can only reduce in size if this order is triggered
	/// </summary>
	[JsonPropertyName("reduceOnly")]
	public bool ReduceOnly { get; set; }
	// If it is true, your position can only reduce in size if this order is triggered.
	// * This property may not be returned in some scenarios regarding spot order.
	// You should refer to the actual data

	/// <summary>
	/// What is a close on trigger order? For a stop loss order that a user intends to
	/// close the position, set this parameter to true
	/// </summary>
	[JsonPropertyName("closeOnTrigger")]
	public bool CloseOnTrigger { get; set; }

	/// <summary>
	/// Product type
	/// </summary>
	[JsonPropertyName("category")]
	public BybitCategory Category { get; set; }

	/// <summary>
	/// Timestamp in milliseconds with UTC time
	/// </summary>
	[JsonPropertyName("createdTime")]
	public Int64? CreatedTimeMs { get; set; }

	/// <summary>
	/// UTC time converted from <see cref="CreatedTimeMs"/>
	/// </summary>
	public DateTime CreatedTime => CreatedTimeMs.FromMillisecondsToUtcDateTime();

	/// <summary>
	/// Timestamp in milliseconds with UTC time
	/// </summary>
	[JsonPropertyName("updatedTime")]
	public Int64? UpdatedTimeMs { get; set; }

	/// <summary>
	/// UTC time converted from <see cref="UpdatedTimeMs"/>
	/// </summary>
	public DateTime UpdatedTime => UpdatedTimeMs.FromMillisecondsToUtcDateTime();
	#endregion
}
