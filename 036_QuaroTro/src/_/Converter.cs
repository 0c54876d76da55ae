/*
 * Extension methods translate between the exchange API's enums and records and the trading
 * platform's business-layer types, in both directions. Several conversions chain type tests and
 * throw NotSupportedException on any input they don't cover; the message is a prefix from a.n
 * followed by the value. ToAggressorFlag falls back to None instead of throwing, and the
 * platform-to-exchange time-in-force mapping falls back to GTC. The methods keep no state and
 * share only the character constants used to build symbol names.
 */
using System;
using System.Text;

using QuaroTro.API;

using TradingPlatform.BusinessLayer;

namespace 냂
{
	internal static class Converter
	{
		internal const string PerpetualSuffix = "Perp";

		/// <summary>
		/// Separators for ToSymbolName, which emits the market title, a space, then a parenthesised
		/// part.
		/// </summary>
		internal const char Space = ' ', OpenParenthesis = '(', CloseParenthesis = ')';

		#region Internal

		/// <summary>
		/// Only perpetual products are mapped, to derivative currencies; every other product type
		/// throws.
		/// </summary>
		internal static TradingPlatform.BusinessLayer.SymbolType ToSymbolType(this QuavaBexProductType t)
		{
			return t is QuavaBexProductType.Perpetual
				? TradingPlatform.BusinessLayer.SymbolType.DerivativeCurrencies
				: throw new NotSupportedException($"{a.n.넎()}{t}");
		}

		internal static string ToSymbolName(this MarketInfo t)
		{
			StringBuilder s = new StringBuilder()
				.Append(t.MarketTitle)
				.Append(Space)
				.Append(OpenParenthesis);

			// For a non-perpetual market the parentheses stay empty, so title X yields "X ()"; a
			// perpetual one gets a string from a.n between them.
			if (t.ProductType is QuavaBexProductType.Perpetual)
				s.Append(a.n.냤());

			_ = s.Append(CloseParenthesis);

			return s.ToString();
		}

		/// <summary>
		/// Converts the specified <paramref name="t"/> to a <see cref="ChartResolution"/> period counted in whole minutes
		/// </summary>
		internal static ChartResolution ToVendorPeriod(this Period t) => (ChartResolution)(int)(t.Ticks / TimeSpan.TicksPerMinute);

		/// <summary>
		/// Unlike ToSide, a side other than Long or Short gives None rather than throwing.
		/// </summary>
		internal static AggressorFlag ToAggressorFlag(this QuavaBexSide t)
			=> t is QuavaBexSide.Long
				? AggressorFlag.Buy
				: t is QuavaBexSide.Short
					? AggressorFlag.Sell
					: AggressorFlag.None;

		internal static Side ToSide(this QuavaBexSide t)
			=> t is QuavaBexSide.Long
				? Side.Buy
				: t is QuavaBexSide.Short
					? Side.Sell
					: throw new NotSupportedException($"{a.n.냡()}{t}");

		/// <summary>
		/// Canceling, Amending and the other pending states all count as Opened; only Closed maps
		/// to Filled.
		/// </summary>
		internal static OrderStatus ToOrderStatus(this QuavaBexOrderStatus t)
			=> t is QuavaBexOrderStatus.Processing or
					QuavaBexOrderStatus.Open or
					QuavaBexOrderStatus.Placed or
					QuavaBexOrderStatus.Canceling or
					QuavaBexOrderStatus.Amending or
					QuavaBexOrderStatus.Cancelingall
				? OrderStatus.Opened
				: t is QuavaBexOrderStatus.Closed
					? OrderStatus.Filled
					: t is QuavaBexOrderStatus.Rejected
						? OrderStatus.Refused
						: t is QuavaBexOrderStatus.Canceled
							? OrderStatus.Cancelled
							: throw new NotSupportedException($"{a.n.낙()}{t}");

		/// <summary>
		/// Undefined and PostOnly both collapse to GTC, so the post-only flag is lost here;
		/// ToQuavaBexTimeInForce restores it only when its postOnly argument is true.
		/// </summary>
		internal static TradingPlatform.BusinessLayer.TimeInForce ToTimeInForce(this QuavaBexTimeInForce t)
			=> t is QuavaBexTimeInForce.Undefined or
					QuavaBexTimeInForce.GTC or
					QuavaBexTimeInForce.PostOnly
				? TradingPlatform.BusinessLayer.TimeInForce.GTC
				: t is QuavaBexTimeInForce.IOC
					? TradingPlatform.BusinessLayer.TimeInForce.IOC
					: t is QuavaBexTimeInForce.FOK
						? TradingPlatform.BusinessLayer.TimeInForce.FOK
						: throw new NotSupportedException($"{a.n.낗()}{t}");

		/// <summary>
		/// Eight exchange order types each map to an order type id string from a.n; any other type
		/// throws.
		/// </summary>
		internal static string ToOrderTypeId(this QuavaBexOrderType t)
			=> t is QuavaBexOrderType.Market
				? a.n.냕()
				: t is QuavaBexOrderType.Limit
					? a.n.냀()
					: t is QuavaBexOrderType.StopMarket
						? a.n.냞()
						: t is QuavaBexOrderType.StopLimit
							? a.n.냼()
							: t is QuavaBexOrderType.StopLoss
								? a.n.넄()
								: t is QuavaBexOrderType.StopLossLimit
									? a.n.냮()
									: t is QuavaBexOrderType.TakeProfit
										? a.n.냴()
										: t is QuavaBexOrderType.TakeProfitLimit
											? a.n.냖()
											: throw new NotSupportedException($"{a.n.냄()}{t}");

		/// <summary>
		/// Mirrors ToSide, so Buy to Long and back to Buy round-trips.
		/// </summary>
		internal static QuavaBexSide ToQuavaBexSide(this Side t)
			=> t == Side.Buy
				? QuavaBexSide.Long
				: t == Side.Sell
					? QuavaBexSide.Short
					: throw new NotSupportedException($"{a.n.냡()}{t}");

		/// <summary>
		/// postOnly takes precedence over t, e.g. IOC with postOnly true yields PostOnly; platform
		/// values other than GTC, FOK and IOC default to GTC instead of throwing.
		/// </summary>
		internal static QuavaBexTimeInForce ToQuavaBexTimeInForce(this TradingPlatform.BusinessLayer.TimeInForce t, bool postOnly = default)
		{
			return postOnly ? QuavaBexTimeInForce.PostOnly : t switch
			{
				TradingPlatform.BusinessLayer.TimeInForce.GTC => QuavaBexTimeInForce.GTC,
				TradingPlatform.BusinessLayer.TimeInForce.FOK => QuavaBexTimeInForce.FOK,
				TradingPlatform.BusinessLayer.TimeInForce.IOC => QuavaBexTimeInForce.IOC,
				_ => QuavaBexTimeInForce.GTC
			};
		}

		/// <summary>
		/// For example, id 30 sets Funding and returns true, while id 60 sets Undefined and returns
		/// false; the test compares the enum's int value with Undefined's.
		/// </summary>
		internal static bool TryGetBalanceHistoryType(this MessageReportType t, out RabbitBalanceHistoryType type)
		{
			// Report type ids map to balance-history kinds (as the reports are named: 40 fees, 50
			// points, the PnL); any other id yields Undefined and a false result, while the out value is still set.
			return (int)(type = t.Id switch
			{
				10 => RabbitBalanceHistoryType.Deposit,
				20 => RabbitBalanceHistoryType.Withdraw,
				30 => RabbitBalanceHistoryType.Funding,
				40 => RabbitBalanceHistoryType.Fee,
				50 => RabbitBalanceHistoryType.PnL,
				_ => RabbitBalanceHistoryType.Undefined
			}) is not (int)RabbitBalanceHistoryType.Undefined;
		}

		#endregion
	}
}
