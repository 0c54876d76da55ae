using System;
using System.Collections.Generic;
using OandaV20Vendor.OandaAPIWrapper;
using OandaV20Vendor.OandaAPIWrapper.DataTypes;
using OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace OandaV20Vendor;

/// <summary>
/// Conversions between the broker's API values and the core's, written from OandaV20Vendor's callers: order types,
/// sides, time in force, brackets, account values, order requests and the split of long history ranges.
/// </summary>
internal static class OandaV20Utils
{
	/// <summary>The most candles the candles request answers at once.</summary>
	internal const int MAX_CANDLES_PER_REQUEST = 5000;

	// The API's enum values are read into the enums by their JSON names already; instrument types come as text.
	internal static OrderTypeOanda GetEnumValue(OrderTypeOanda value) => value;
	internal static TimeInForceOanda GetEnumValue(TimeInForceOanda value) => value;
	internal static TransactionTypeEnum GetEnumValue(TransactionTypeEnum value) => value;

	internal static InstrumentType GetEnumValue(string instrumentType)
		=> (InstrumentType)InstrumentType.CFD.DeserializeFromJson(instrumentType);

	/// <summary>Units are signed: positive buys, negative sells.</summary>
	internal static Side GetSide(double units) => units < 0 ? Side.Sell : Side.Buy;

	internal static TimeInForce GetTiff(TimeInForceOanda timeInForce) => timeInForce switch
	{
		TimeInForceOanda.GTD => TimeInForce.GTD,
		TimeInForceOanda.GFD => TimeInForce.Day,
		TimeInForceOanda.FOK => TimeInForce.FOK,
		TimeInForceOanda.IOC => TimeInForce.IOC,
		_ => TimeInForce.GTC
	};

	private static string GetTiff(TimeInForce timeInForce) => timeInForce switch
	{
		TimeInForce.GTD => TimeInForceOanda.GTD.SerializeToJson(),
		TimeInForce.Day => TimeInForceOanda.GFD.SerializeToJson(),
		TimeInForce.FOK => TimeInForceOanda.FOK.SerializeToJson(),
		TimeInForce.IOC => TimeInForceOanda.IOC.SerializeToJson(),
		_ => TimeInForceOanda.GTC.SerializeToJson()
	};

	/// <summary>The core's order type of an order: a take-profit is a limit and a stop-loss a stop on the trade.</summary>
	internal static string GetOrderType(OrderTypeOanda orderType) => orderType switch
	{
		OrderTypeOanda.Limit or OrderTypeOanda.TakeProfit => "Limit",
		OrderTypeOanda.Stop or OrderTypeOanda.StopLoss or OrderTypeOanda.GuaranteedStopLoss => "Stop",
		OrderTypeOanda.MarketIfTouched => "MarketIfTouched",
		OrderTypeOanda.TrailingStopLoss => "Tr.stop",
		_ => "Market"
	};

	/// <summary>
	/// The brackets an order transaction asks for on fill, as the pending orders carry them: take-profit and
	/// stop-loss at prices, a trailing stop-loss as an offset in ticks (it replaces a fixed one).
	/// </summary>
	internal static void SetSLTP(Transaction transaction, InstrumentOanda instrument, MessageOpenOrder order)
	{
		if (transaction.TakeProfitOnFill != null)
			order.TakeProfit = SlTpHolder.CreateTP(transaction.TakeProfitOnFill.Price, PriceMeasurement.Absolute);
		if (transaction.StopLossOnFill != null)
			order.StopLoss = SlTpHolder.CreateSL(transaction.StopLossOnFill.Price, PriceMeasurement.Absolute, false);
		if (transaction.TrailingStopLossOnFill != null)
			order.StopLoss = SlTpHolder.CreateSL((double)((decimal)transaction.TrailingStopLossOnFill.Distance / (decimal)instrument.TickSize), PriceMeasurement.Offset, true);
	}

	/// <summary>
	/// The account's values as additional info: from the polled state where there is one, else from the summary.
	/// </summary>
	internal static void FillAccountAditionalInfo(MessageAccount account, AccountState state, AccountSummaryOanda summary)
	{
		var items = new List<AdditionalInfoItem>();
		void Add(string id, double value) => items.Add(new AdditionalInfoItem
		{
			Id = id,
			NameKey = id,
			GroupInfo = "Account",
			DataType = ComparingType.Double,
			Value = value,
			SortIndex = items.Count
		});

		Add("NAV", state?.NetAssetValue ?? summary.NetAssetValue);
		Add("Unrealized P/L", state?.UnrealizedPL ?? summary.UnrealizedPL);
		Add("Margin used", state?.MarginUsed ?? summary.MarginUsed);
		Add("Margin available", state?.MarginAvailable ?? summary.MarginAvailable);
		if (state != null)
		{
			Add("Position value", state.PositionValue);
			Add("Withdrawal limit", state.WithdrawalLimit);
			Add("Margin closeout percent", state.MarginCloseoutPercent);
		}
		account.AccountAdditionalInfo = items;
	}

	/// <summary>
	/// Fills the request's order from the core's order: quantity in lots of the minimum trade size, signed by side.
	/// An order on a position (PositionId) is a protective order on that trade (limit: take-profit, stop: stop-loss,
	/// trailing: trailing stop-loss); otherwise market, limit, stop and market-if-touched orders with their brackets.
	/// A combination with no API order leaves the order null.
	/// </summary>
	internal static void CreateOrderRequest(OrderRequestParameters parameters, PlaceOrderRequest request, double minimumTradeSize)
	{
		var tickSize = parameters.Symbol?.TickSize ?? double.NaN;
		var units = (decimal)parameters.Quantity * (decimal)minimumTradeSize * (parameters.Side == Side.Sell ? -1 : 1);
		var tif = GetTiff(parameters.TimeInForce);
		var gtd = parameters.TimeInForce == TimeInForce.GTD ? parameters.ExpirationTime : default;

		if (!string.IsNullOrEmpty(parameters.PositionId))
		{
			request.Order = parameters.OrderTypeId switch
			{
				"Limit" => new TakeProfitOrderRequest { TradeID = parameters.PositionId, Price = parameters.Price },
				"Stop" => new StopLossOrderRequest { TradeID = parameters.PositionId, Price = parameters.TriggerPrice },
				"Tr.stop" when !double.IsNaN(tickSize) => new TrailingStopLossOrderRequest { TradeID = parameters.PositionId, Distance = (double)((decimal)parameters.TrailOffset * (decimal)tickSize) },
				_ => null
			};
		}
		else
		{
			MainOrderRequestBase order = parameters.OrderTypeId switch
			{
				"Market" => new MarketOrderRequest(),
				"Limit" => new LimitOrderRequest { Price = parameters.Price },
				"Stop" => new StopOrderRequest { Price = parameters.TriggerPrice },
				"MarketIfTouched" => new MarketIfTouchedOrderRequest { Price = parameters.TriggerPrice },
				_ => null
			};
			if (order != null)
			{
				order.InstrumentId = parameters.SymbolId;
				order.Units = units;
				// A market order fills at once or not at all.
				if (order is MarketOrderRequest)
				{
					tif = TimeInForceOanda.FOK.SerializeToJson();
					gtd = default;
				}
				SetBrackets(parameters, order, tickSize);
			}
			request.Order = order;
		}

		if (request.Order != null)
		{
			request.Order.TimeInForce = tif;
			request.Order.GTDTime = gtd;
			if (!string.IsNullOrEmpty(parameters.Comment))
				request.Order.ClientExtensions = new ClientExtensions { Comment = parameters.Comment };
		}
	}

	/// <summary>Brackets at prices; offsets in ticks are counted from the order's price (the trailing one as a distance).</summary>
	private static void SetBrackets(OrderRequestParameters parameters, MainOrderRequestBase order, double tickSize)
	{
		var basePrice = order is OrderRequestWithPrice withPrice ? withPrice.Price : double.NaN;
		var sign = parameters.Side == Side.Sell ? -1 : 1;

		double Price(SlTpHolder holder, int direction) => holder.PriceMeasurement == PriceMeasurement.Absolute
			? holder.Price
			: basePrice + direction * sign * holder.Price * tickSize;

		var tp = parameters.TakeProfit;
		if (tp != null && !double.IsNaN(Price(tp, 1)))
			order.TakeProfitOnFill = new SlTpDetails { Price = Price(tp, 1), TimeInForce = TimeInForceOanda.GTC.SerializeToJson() };

		var sl = parameters.StopLoss;
		if (sl == null)
			return;
		if (sl.IsTrailing && sl.PriceMeasurement == PriceMeasurement.Offset && !double.IsNaN(tickSize))
			order.TrailingStopLossOnFill = new TrailingStopLossDetails { Distance = (double)((decimal)sl.Price * (decimal)tickSize), TimeInForce = TimeInForceOanda.GTC.SerializeToJson() };
		else if (!double.IsNaN(Price(sl, -1)))
			order.StopLossOnFill = new SlTpDetails { Price = Price(sl, -1), TimeInForce = TimeInForceOanda.GTC.SerializeToJson() };
	}

	/// <summary>
	/// Splits [from, to] (to no later than now) into ascending ranges of at most MAX_CANDLES_PER_REQUEST bars of the
	/// period each.
	/// </summary>
	internal static TimeRange[] SplitHistory(Period period, DateTime from, DateTime to, DateTime now)
	{
		if (to > now)
			to = now;
		var result = new List<TimeRange>();
		if (from >= to)
			return result.ToArray();
		var step = TimeSpan.FromTicks(period.Duration.Ticks * MAX_CANDLES_PER_REQUEST);
		for (var start = from; start < to;)
		{
			var end = to - start > step ? start + step : to;
			result.Add(new TimeRange(start, end));
			start = end;
		}
		return result.ToArray();
	}
}
