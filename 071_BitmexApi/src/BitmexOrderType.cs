using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Bitmex.Api
{
	/// <summary>
	/// Values written to the "ordType" parameter through their EnumMember names.
	/// </summary>
	[JsonConverter(typeof(StringEnumConverter))]
	public enum BitmexOrderType
	{
		/// <summary>
		/// Immediately executes a trade against the current best price. When you send a Market order, you will not know the exact prices you will get until you receive the execution reports.
		/// </summary>
		[EnumMember(Value = "Market")]
		Market,

		/// <summary>
		/// A limit order rests until the price crosses your limit in the correct direction. Limit orders can be placed on the order book or executed immediately, up to their limit price.
		/// </summary>
		[EnumMember(Value = "Limit")]
		Limit,

		/// <summary>
		/// Stop orders are also known as a Stop Loss order. They rest on the order book until the triggering price crosses the stopPrice passed in the order. When the triggering price is crossed, the system will submit a market order. A stop does not guarantee the execution price of the market order. For guaranteed execution at the StopPx, use StopLimit instead.
		/// </summary>
		[EnumMember(Value = "Stop")]
		Stop,

		/// <summary>
		/// StopLimit orders are also known as a Stop Loss order with slippage. They rest on the order book until the triggering price crosses the stopPrice passed in the order. When the triggering price is crossed, the system will submit a limit order. A StopLimit order will only fill at the price specified or lower for buys and higher for sells.
		/// </summary>
		[EnumMember(Value = "StopLimit")]
		StopLimit,

		/// <summary>
		/// TrailingStopPeg orders are stop orders that trail the current market price. When you enter a TrailingStopPeg, it will create a stop on the order book that is always a trailingOffset over (if buying) or under (if selling) the peg value. The value that the order should be pegged to is then set using the pegPriceType parameter. As price movement in the peg value occurs, the stopPrice of the resting stop order will update to maintain the trailingOffset spacing. This order type is particularly useful to traders wanting to trail the market price with a Stop-Market order to manage loss and/or protect a trailing limit order.
		/// </summary>
		[EnumMember(Value = "Pegged")]
		Pegged,

		/// <summary>
		/// MarketIfTouched orders are usually used as an opening entry order rather than stop risk management. Think of a MarketIfTouched order as the opposite of a Stop. For example, a MarketIfTouched buy order would be used to buy as the price drops. Like a Stop, a MarketIfTouched is not guaranteed to execute at the stopPrice.
		/// </summary>
		[EnumMember(Value = "MarketIfTouched")]
		MarketIfTouched,

		/// <summary>
		/// LimitIfTouched orders only place a limit order in the book when the triggering price has been crossed. Like a Stop, a LimitIfTouched order will only fill at the limit price or better.
		/// </summary>
		[EnumMember(Value = "LimitIfTouched")]
		LimitIfTouched
	}
}
