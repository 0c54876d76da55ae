using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Bitmex.Api
{
	/// <summary>
	/// None serializes to an empty string, so setting it still writes a pegPriceType key with no
	/// value.
	/// </summary>
	[JsonConverter(typeof(StringEnumConverter))]
	public enum BitmexPegPriceType
	{
		[EnumMember(Value = "")]
		None,

		/// <summary>
		/// Tracks the current market open price.
		/// TrailingStopPeg orders are stop orders that trail the current market price.
		/// When you enter a TrailingStopPeg, it will create a stop on the order book that is always a trailingOffset over (if buying) or under (if selling) the peg value.
		/// The value that the order should be pegged to is then set using the pegPriceType parameter.
		/// As price movement in the peg value occurs, the stopPrice of the resting stop order will update to maintain the trailingOffset spacing.
		/// This order type is particularly useful to traders wanting to trail the market price with a Stop-Market order to manage loss and/or protect a trailing limit order.
		/// </summary>
		[EnumMember(Value = "TrailingStopPeg")]
		TrailingStop
	}
}
