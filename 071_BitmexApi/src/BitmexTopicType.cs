/*
 * Topic names for socket subscriptions, mapped to wire text by StringEnumConverter.
 * BitmexTopicArgumentContainer builds and parses topic arguments from the same EnumMember text.
 */
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Bitmex.Api
{
	[JsonConverter(typeof(StringEnumConverter))]
	public enum BitmexTopicType
	{
		[EnumMember(Value = "instrument")]
		Instrument,

		[EnumMember(Value = "quote")]
		Quote,

		/// <summary>
		/// The member name differs from its wire text, so lookups must use the EnumMember value,
		/// not ToString.
		/// </summary>
		[EnumMember(Value = "orderBookL2")]
		FullLevel2OrderBook,

		[EnumMember(Value = "trade")]
		LiveTrades,

		[EnumMember(Value = "execution")]
		Execution,

		[EnumMember(Value = "order")]
		Order,

		[EnumMember(Value = "margin")]
		Margin,

		[EnumMember(Value = "position")]
		Position,

		[EnumMember(Value = "transact")]
		Transact,

		[EnumMember(Value = "wallet")]
		Wallet
	}
}
