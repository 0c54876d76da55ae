/*
 * Converts between WooX API enums and models and the trading platform's types, in both directions,
 * using stateless extension methods. Most conversions are switch expressions that throw
 * ArgumentOutOfRangeException for any value with no counterpart, so an unmapped value shows up as
 * an exception at the call site. Period and leverage lookups go through the shared WooXMappers
 * tables. Some ids returned by the ToOrderTypeId overloads are the same ones the stop-loss and
 * take-profit checks compare against, so these methods must change together.
 */
using System;
using System.Linq;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

using WooXVendor.API;

namespace WooXVendor;

static class AvailableMethodsExtensionMethods
{
	public static SymbolType ToSymbolType(this WooXSymbolTypeHint hint) =>
		hint switch
		{
			WooXSymbolTypeHint.Forex => SymbolType.Forex,
			WooXSymbolTypeHint.Spot => SymbolType.Spot,
			WooXSymbolTypeHint.Futures => SymbolType.Futures,
			_ => throw new ArgumentOutOfRangeException($"{a.ab.난()}{hint}")
		};

	/// <summary>
	/// Convert Unix time in milliseconds to UTC <see cref="DateTime"/>.
	/// </summary>
	public static DateTime FromUnixMilliseconds(this long? unixMilliseconds) =>
		unixMilliseconds is null ? default : DateTimeOffset.FromUnixTimeMilliseconds(unixMilliseconds.Value).UtcDateTime;


	/// <summary>
	/// Convert Unix timestamp in seconds (not Milliseconds!) to UTC <see cref="DateTime"/>.
	/// </summary>
	/// <returns>UTC DateTime</returns>
	public static DateTime FromUnixSeconds(this long? unixSeconds) =>
		unixSeconds is null ? default : DateTimeOffset.FromUnixTimeSeconds(unixSeconds.Value).UtcDateTime;

	/// <summary>
	/// Null stays null. A value is rounded to the nearest whole second by Convert.ToInt64 before
	/// the long overload is used, so fractional seconds are lost; midpoints round to even, so 2.5
	/// becomes 2 and 3.5 becomes 4.
	/// </summary>
	public static DateTime? FromUnixSeconds(this double? unixSeconds) =>
		unixSeconds is null ? null : FromUnixSeconds((long?)Convert.ToInt64(unixSeconds.Value));

	/// <summary>
	/// Looks the period up in the shared PeriodsMapper table; a platform period with no WooX candle
	/// period throws rather than falling back to another period.
	/// </summary>
	public static WooXCandlePeriod ToWooXCandlePeriod(this Period period)
	{
		if (WooXMappers.PeriodsMapper.TryGetDirect(period, out WooXCandlePeriod result))
			return result;
		throw new ArgumentOutOfRangeException($"{a.ab.냣()}{period}");
	}

	/// <summary>
	/// A null side throws, the same as any value other than Buy or Sell.
	/// </summary>
	public static AggressorFlag ToAggressorFlag(this WooXSide? side) =>
		side switch
		{
			WooXSide.Buy => AggressorFlag.Buy,
			WooXSide.Sell => AggressorFlag.Sell,
			_ => throw new ArgumentOutOfRangeException($"{a.ab.넎()}{side}")
		};

	/// <summary>
	/// Reading Type!.Value throws InvalidOperationException when the order has no type. Every type
	/// other than IOC and FOK, including PostOnly and ClosePosition, is reported as GoodTillCancel,
	/// so this is not an exact inverse of ToWooXOrderType.
	/// </summary>
	public static TimeInForce ToTimeInForce(this WooXVendor.API.Models.Order order) =>
		order.Type!.Value switch
		{
			WooXOrderType.Limit or WooXOrderType.Market or WooXOrderType.PostOnly or WooXOrderType.Liquidate or WooXOrderType.ClosePosition or WooXOrderType.AutoCancel => TimeInForce.GoodTillCancel,
			WooXOrderType.IOC => TimeInForce.ImmediateOrCancel,
			WooXOrderType.FOK => TimeInForce.FillOrKill,
			_ => throw new ArgumentOutOfRangeException($"{a.ab.냤()}{order.Type}")
		};

	/// <summary>
	/// postOnly is checked first and wins over any time in force, even one the switch would reject.
	/// For example, GoodTillCancel with postOnly false gives Limit, and ToTimeInForce maps Limit
	/// back to GoodTillCancel.
	/// </summary>
	public static WooXOrderType ToWooXOrderType(this TimeInForce orderTimeInForce, bool postOnly = false)
	{
		if (postOnly)
			return WooXOrderType.PostOnly;

		return orderTimeInForce switch
		{
			TimeInForce.GoodTillCancel => WooXOrderType.Limit,
			TimeInForce.FillOrKill => WooXOrderType.FOK,
			TimeInForce.ImmediateOrCancel => WooXOrderType.IOC,
			_ => throw new ArgumentOutOfRangeException($"{a.ab.냤()}{orderTimeInForce}")
		};
	}

	/// <summary>
	/// A Replaced order is reported as Opened, the same as New; any status not listed throws.
	/// </summary>
	public static OrderStatus ToOrderStatus(this WooXOrderStatus status) =>
		status switch
		{
			WooXOrderStatus.New or WooXOrderStatus.Replaced => OrderStatus.Opened,
			WooXOrderStatus.Cancelled => OrderStatus.Cancelled,
			WooXOrderStatus.PartialFilled => OrderStatus.PartiallyFilled,
			WooXOrderStatus.Filled => OrderStatus.Filled,
			WooXOrderStatus.Rejected => OrderStatus.Refused,
			_ => throw new ArgumentOutOfRangeException($"{a.ab.냡()}{status}")
		};

	public static Side ToSide(this WooXSide side) =>
		side switch
		{
			WooXSide.Buy => Side.Buy,
			WooXSide.Sell => Side.Sell,
			_ => throw new ArgumentOutOfRangeException($"{a.ab.넎()}{side}")
		};

	public static WooXSide ToWooXSide(this Side side) =>
		side switch
		{
			Side.Buy => WooXSide.Buy,
			Side.Sell => WooXSide.Sell,
			_ => throw new ArgumentOutOfRangeException($"{a.ab.넎()}{side}")
		};

	/// <summary>
	/// Null passes through as null. The limit-style types share one id, and Market and Liquidate
	/// share another. ClosePosition is not listed here, so it throws.
	/// </summary>
	public static string? ToOrderTypeId(this WooXOrderType? orderType) =>
		orderType switch
		{
			null => null,
			WooXOrderType.Limit or WooXOrderType.IOC or WooXOrderType.FOK or WooXOrderType.PostOnly or WooXOrderType.AutoCancel => a.ab.낙(),
			WooXOrderType.Market or WooXOrderType.Liquidate => a.ab.낗(),
			_ => throw new ArgumentOutOfRangeException($"{a.ab.냕()}{orderType}")
		};

	/// <summary>
	/// Arm order matters: the Market-with-Trailing guard must come before the plain Market arm, or
	/// trailing orders would get the Market id. ClosePosition maps only for the TakeProfit and
	/// StopLoss algo types and throws otherwise. The TakeProfit and StopLoss ids are the ones
	/// tested by IsLimitOrderTypeId and IsStopOrderTypeId.
	/// </summary>
	public static string ToOrderTypeId(this BinancePnLOrdersPendingAlgoOrder order)
	{
		return order.Type switch
		{
			WooXOrderType.Limit or WooXOrderType.IOC or WooXOrderType.FOK or WooXOrderType.PostOnly or WooXOrderType.AutoCancel => a.ab.냀(),
			WooXOrderType.ClosePosition when order.AlgoType == WooXAlgoOrderType.TakeProfit => a.ab.낙(),
			WooXOrderType.ClosePosition when order.AlgoType == WooXAlgoOrderType.StopLoss => a.ab.냼(),
			WooXOrderType.Market when order.AlgoType == WooXAlgoOrderType.Trailing => a.ab.냞(),
			WooXOrderType.Market or WooXOrderType.Liquidate => a.ab.냼(),
			_ => throw new ArgumentOutOfRangeException($"{a.ab.냕()}{order.Type}")
		};
	}

	/// <summary>
	/// Converts double to a string without scientific notation.
	/// </summary>
	/// <returns>String representation without scientific notation</returns>
	public static string ToPlainString(this double value) => $"{value.ToString(a.ab.넄())}{a.ab.냮()}";

	/// <summary>
	/// Converts 0 to null.
	/// </summary>
	public static double? ZeroToNull(this double? value, bool forApi = false) => value is null || value == 0 ? null : value;

	/// <summary>
	/// Compares only these five fields, using exact == on doubles; a row that differs only in other
	/// fields counts as the same.
	/// </summary>
	public static bool IsSameAs(this WooXPositionInfoRow first, WooXPositionInfoRow second) =>
		first.IsOpened == second.IsOpened &&
		first.Holding == second.Holding &&
		first.Symbol == second.Symbol &&
		first.AverageOpenPrice == second.AverageOpenPrice &&
		first.Side == second.Side;

	/// <summary>
	/// Compares only these six balance fields, using exact double equality; differences in any
	/// other field are ignored.
	/// </summary>
	public static bool IsSameAs(this WooXBalanceInfoRow first, WooXBalanceInfoRow second) =>
		first.Frozen == second.Frozen &&
		first.AvailableBalance == second.AvailableBalance &&
		first.Interest == second.Interest &&
		first.Holding == second.Holding &&
		first.OutstandingHolding == second.OutstandingHolding &&
		first.PendingExposure == second.PendingExposure;

	public static Side Opposite(this Side side)
	{
		return side switch
		{
			Side.Buy => Side.Sell,
			Side.Sell => Side.Buy,
			_ => throw new ArgumentOutOfRangeException($"{a.ab.냴()}{side}")
		};
	}

	/// <summary>
	/// Null, or any value other than Buy and Sell, gives Both.
	/// </summary>
	public static WooXPositionSide ToPositionSide(this WooXSide? side)
	{
		switch (side)
		{
			case WooXSide.Buy:
				return WooXPositionSide.Long;
			case WooXSide.Sell:
				return WooXPositionSide.Short;
			default:
				return WooXPositionSide.Both;
		}
	}

	/// <summary>
	/// Both, or any value other than Long and Short, maps to Both, so Both has no opposite.
	/// </summary>
	public static WooXPositionSide Opposite(this WooXPositionSide side)
	{
		switch (side)
		{
			case WooXPositionSide.Long:
				return WooXPositionSide.Short;
			case WooXPositionSide.Short:
				return WooXPositionSide.Long;
			default:
				return WooXPositionSide.Both;
		}
	}

	/// <summary>
	/// Both conditions are required: an order carrying the stop id but no PositionId is not counted
	/// as a stop loss.
	/// </summary>
	public static bool IsStopLossOrder(this OrderRequestParameters parameters) => parameters.PositionId is not null && IsStopOrderTypeId(parameters.OrderTypeId);

	public static bool IsStopLossOrder(this MessageOpenOrder order) => order.PositionId is not null && IsStopOrderTypeId(order.OrderTypeId);

	static bool IsStopOrderTypeId(string typeName) => typeName == a.ab.냼();

	public static bool IsTakeProfitOrder(this OrderRequestParameters parameters) => parameters.PositionId is not null && IsLimitOrderTypeId(parameters.OrderTypeId);

	public static bool IsTakeProfitOrder(this MessageOpenOrder order) => order.PositionId is not null && IsLimitOrderTypeId(order.OrderTypeId);

	static bool IsLimitOrderTypeId(string typeName) => typeName == a.ab.낙();

	/// <summary>
	/// Only the first item with a matching Id is examined. If its value is null or not a T, the
	/// result is false even when a later item would match. A null item list also gives false.
	/// </summary>
	public static bool TryGetAdditionalInfo<T>(this MessageOpenOrder order, string key, out T value)
	{
		var pair = order.AdditionalInfoItems?.FirstOrDefault(item => item.Id == key);

		if (pair?.Value is T typedValue)
		{
			value = typedValue;
			return true;
		}

		value = default!;
		return false;
	}

	/// <summary>
	/// The spot table is tried first, and the futures table only when spot has no entry, so a
	/// symbol listed in both gets the spot leverage.
	/// </summary>
	public static bool TryGetLeverage(this string symbol, out double leverage) =>
		WooXMappers.SpotLeverageMapper.TryGetDirect(symbol, out leverage) ||
		WooXMappers.FuturesLeverageMapper.TryGetDirect(symbol, out leverage);
}
