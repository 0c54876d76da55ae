/*
 * Static helpers for the LMAX vendor. They parse numbers invariantly, rescale LMAX timestamps to
 * DateTime ticks, and map order types and time-in-force between LMAX and the platform. They also
 * find the platform position for an LMAX position, build stop-loss and take-profit ids, compute
 * commission and look up collateral requirements. The methods are independent and hold no state
 * beyond read-only sets and tick bounds.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Com.Lmax.Api;
using Com.Lmax.Api.Order;
using Com.Lmax.Api.OrderBook;
using Com.Lmax.Api.Position;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using OrderType = Com.Lmax.Api.Order.OrderType;

namespace LMAXVendor
{
	internal static class LMAXToolKit
	{
		/// <summary>
		/// These are the clamp bounds used by LMAXTicksToMicrosoftTicks, so a scaled value never
		/// falls outside the range DateTime accepts.
		/// </summary>
		private static readonly long maxTicks = DateTime.MaxValue.Ticks;
		private static readonly long minTicks = DateTime.MinValue.Ticks;

		private static readonly IEnumerable<string> fixedCommissionInstruments = new HashSet<string> { LMAXVendor.fixedCommissionInstrument };

		internal static readonly IEnumerable<string> transactionTypePatterns = new HashSet<string>
		{
			LMAXVendor.buyStrPattern,
			LMAXVendor.buyStopStrPattern,
			LMAXVendor.buyLimitStrPattern,
			LMAXVendor.buyOCOStrPattern,
			LMAXVendor.phoneStrPattern,
			LMAXVendor.accessStrPattern,
			LMAXVendor.administrationFeeStrPattern,
			LMAXVendor.rolloverFeeStrPattern,
			LMAXVendor.sellStrPattern,
			LMAXVendor.sellStopStrPattern,
			LMAXVendor.sellLimitStrPattern,
			LMAXVendor.sellOCOStrPattern
		};

		internal static readonly IEnumerable<string> cryptoCurrencies = new HashSet<string>
		{
			LMAXVendor.currencyBTC,
			LMAXVendor.currencyETH,
			LMAXVendor.currencyBCH,
			LMAXVendor.currencyBTG,
			LMAXVendor.currencyZEC
		};

		/// <summary>
		/// Returns 0 for null or empty text, for unparsable text (TryParse leaves 0) and for NaN.
		/// Parsing uses the invariant culture with NumberStyles.Number, so "1,234.5" gives 1234.5
		/// whatever the current culture.
		/// </summary>
		internal static double ConvertStrToDouble(string str)
		{
			if (string.IsNullOrEmpty(str))
				return 0;

			double retValue;
			double.TryParse(str, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out retValue);

			if (double.IsNaN(retValue))
				return 0;

			return retValue;
		}

		/// <summary>
		/// Inputs below ticksAtYearZero are treated as milliseconds: multiplied by 10000, offset by
		/// that constant and clamped to the DateTime range. Inputs at or above the constant come
		/// back unchanged. Example: 1000 gives the constant plus 10,000,000.
		/// </summary>
		internal static long LMAXTicksToMicrosoftTicks(long ticks)
		{
			const long ticksAtYearZero = 621355968000000000L;
			const long microsoftTicksInMilisecond = 10000;

			if (ticks < ticksAtYearZero)
			{
				ticks = ticks * microsoftTicksInMilisecond + ticksAtYearZero;

				if (ticks > maxTicks)
					ticks = maxTicks;

				if (ticks < minTicks)
					ticks = minTicks;

				return ticks;
			}
			return ticks;
		}

		/// <summary>
		/// STP_LIM maps to a limit order and STP_PRT to a stop-limit order; any type not listed
		/// gives an empty string.
		/// </summary>
		internal static string ConvertLmaxOrderTypeToPlatformOrderType(OrderType orderType)
		{
			switch (orderType)
			{
				case OrderType.LIMIT_ORDER:
				case OrderType.STP_LIM:
					return OrderTypePatterns.LimitOrder;
				case OrderType.MARKET_ORDER:
					return OrderTypePatterns.MarketOrder;
				case OrderType.STP:
					return OrderTypePatterns.StopOrder;
				case OrderType.STOP_LIMIT:
				case OrderType.STP_PRT:
					return OrderTypePatterns.StopLimitOrder;

				default:
					return string.Empty;
			}
		}

		/// <summary>
		/// True only for STP_LIM and STP_PRT; plain STP returns false.
		/// </summary>
		internal static bool IsStopOrder(OrderType orderType)
		{
			return orderType == OrderType.STP_LIM || orderType == OrderType.STP_PRT;
		}

		/// <summary>
		/// GTC, IOC, Day and FOK map across; any other value gives Unknown. The reverse conversion
		/// turns Unknown into Day, so the round trip is not symmetric.
		/// </summary>
		internal static Com.Lmax.Api.TimeInForce ConvertToLMAXTimeInForce(TradingPlatform.BusinessLayer.TimeInForce timeInForece)
		{
			return timeInForece == TradingPlatform.BusinessLayer.TimeInForce.GTC ?
				Com.Lmax.Api.TimeInForce.GoodTilCancelled :
				(timeInForece == TradingPlatform.BusinessLayer.TimeInForce.IOC ?
				Com.Lmax.Api.TimeInForce.ImmediateOrCancel :
				(timeInForece == TradingPlatform.BusinessLayer.TimeInForce.Day ?
				Com.Lmax.Api.TimeInForce.GoodForDay :
				(timeInForece == TradingPlatform.BusinessLayer.TimeInForce.FOK ? Com.Lmax.Api.TimeInForce.FillOrKill : Com.Lmax.Api.TimeInForce.Unknown)));
		}

		internal static MessageClosePosition GetClosePositionMessage(MessageOpenPosition position)
		{
			return new MessageClosePosition()
			{
				PositionId = position.PositionId,
			};
		}

		/// <summary>
		/// Positive qty is treated as Sell. Candidates are platform positions with the upper-cased
		/// instrument name, the exact absolute quantity and that side. No candidate gives null and
		/// a single one is returned as is. With several, the one whose Id is in openPositionsIds
		/// wins if it is the only such match; otherwise the first candidate is returned.
		/// </summary>
		internal static Position GetPosition(long id, decimal qty, double? openPrice, double? profitLostCounter, LmaxClient client, List<string> openPositionsIds)
		{
			var instrumentName = client.GetInstrument(id).Name.ToUpper();
			var side = qty > 0 ? Side.Sell : Side.Buy;
			var absQty = (double)Math.Abs(qty);

			var positions = Core.Instance.Positions.Where(p => p.Symbol.Name == instrumentName && p.Quantity == absQty && p.Side == side);
			if (!positions.Any())
				return null;
			if (positions.Count() == 1)
				return positions.First();

			var matchedPositions = positions.Where(p => openPositionsIds.Contains(p.Id));
			return matchedPositions.Count() == 1 ? matchedPositions.First() : positions.First();
		}

		/// <summary>
		/// Appends LMAXVendor.stopLossPostfix to the order id; CreateTakeProfit does the same with
		/// the take-profit postfix.
		/// </summary>
		internal static string CreateStopLoss(string orderId)
		{
			return orderId + LMAXVendor.stopLossPostfix;
		}

		internal static string CreateTakeProfit(string orderId)
		{
			return orderId + LMAXVendor.takeProfitPostfix;
		}

		/// <summary>
		/// Moves openPrice by profitLost in the side's favour: Buy at 1.1000 with 0.0050 gives
		/// 1.1050, and Sell gives 1.0950.
		/// </summary>
		internal static double GetProfitLost(Side side, double openPrice, double profitLost)
		{
			return side == Side.Buy ? openPrice + profitLost : openPrice - profitLost;
		}

		internal static TradingPlatform.BusinessLayer.TimeInForce ConvertLMAXTimeInForceToPlatformTimeInForce(Com.Lmax.Api.TimeInForce lmaxTimeInForce)
		{
			return lmaxTimeInForce == Com.Lmax.Api.TimeInForce.GoodTilCancelled ?
				TradingPlatform.BusinessLayer.TimeInForce.GTC :
				(lmaxTimeInForce == Com.Lmax.Api.TimeInForce.ImmediateOrCancel ?
				TradingPlatform.BusinessLayer.TimeInForce.IOC :
				(lmaxTimeInForce == Com.Lmax.Api.TimeInForce.GoodForDay ?
				TradingPlatform.BusinessLayer.TimeInForce.Day :
				(lmaxTimeInForce == Com.Lmax.Api.TimeInForce.FillOrKill ? TradingPlatform.BusinessLayer.TimeInForce.FOK : TradingPlatform.BusinessLayer.TimeInForce.Day)));
		}

		/// <summary>
		/// With fixed commission the result is the per-contract amount times quantity. Otherwise it
		/// is commission rate × ask / 10000 × quantity / rate; for example, 0.25, ask 1.2, quantity
		/// 100000 and rate 1 give 3. The result never goes below MinimumCommission.
		/// </summary>
		internal static double CalculateCommission(Instrument instrument, double quantity, decimal ask, decimal rate)
		{
			const int rateDec = 10000;
			double commission;
			if (IsUsesFixedCommission(instrument))
			{
				commission = (double)(instrument.Commercial.AggressiveCommissionPerContract * (decimal)quantity).Value;
			}
			else
			{
				commission = (double)(instrument.Commercial.AggressiveCommissionRate * ask / rateDec * (decimal)quantity / rate).Value;
			}
			return Math.Max(commission, (double)instrument.Commercial.MinimumCommission);
		}

		/// <summary>
		/// Requires a crypto asset class or a listed instrument name, together with a per-contract
		/// commission that is set and nonzero. This is what keeps the fixed branch of
		/// CalculateCommission from reading a null.
		/// </summary>
		internal static bool IsUsesFixedCommission(Instrument instrument)
		{
			return (instrument.Underlying.AssetClass == LMAXVendor.assetClassCrypto || fixedCommissionInstruments.Contains(instrument.Name.ToUpper()))
					&& instrument.Commercial.AggressiveCommissionPerContract != null
					&& instrument.Commercial.AggressiveCommissionPerContract != 0;
		}

		/// <summary>
		/// Returns 0 for an unknown instrument. A one-entry schedule applies at any notional;
		/// otherwise the absolute notional must equal a key exactly. Example: {100000: 0.02,
		/// 500000: 0.05} gives 0.02 for -100000 and 0 for 200000.
		/// </summary>
		internal static double GetDepositCollateralRequirement(
			Dictionary<string, Dictionary<double, double>> depositCollateralSchedule,
			string instrumentName,
			double notionalValueInUsd)
		{
			var requirement = 0.0;
			Dictionary<double, double> schedule;

			if (depositCollateralSchedule.TryGetValue(instrumentName, out schedule))
			{
				if (schedule.Values.Count == 1)
				{
					requirement = schedule.Values.First();
				}
				else
				{
					schedule.TryGetValue(Math.Abs(notionalValueInUsd), out requirement);
				}
			}

			return requirement;
		}

		/// <summary>
		/// Only BTC, ETH, BCH and BTG are renamed; every other code, including ZEC, is returned as
		/// given.
		/// </summary>
		internal static string GetVendorAccountCurrency(string currency)
		{
			switch (currency)
			{
				case LMAXVendor.currencyBTC:
					return LMAXVendor.lmaxCurrencyBTC;
				case LMAXVendor.currencyETH:
					return LMAXVendor.lmaxCurrencyETH;
				case LMAXVendor.currencyBCH:
					return LMAXVendor.lmaxCurrencyBCH;
				case LMAXVendor.currencyBTG:
					return LMAXVendor.lmaxCurrencyBTG;
				default:
					return currency;
			}
		}
	}
}
