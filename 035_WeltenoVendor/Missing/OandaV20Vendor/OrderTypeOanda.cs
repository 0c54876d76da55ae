using System.Runtime.Serialization;
using System.Text.Json.Serialization;

namespace OandaV20Vendor.OandaAPIWrapper.DataTypes;

/// <summary>
/// Order types; the EnumMember value is the "type" of an order request and of an order.
/// </summary>
[JsonConverter(typeof(JsonStringEnumConverter<OrderTypeOanda>))]
internal enum OrderTypeOanda
{
	[EnumMember(Value = "MARKET"), JsonStringEnumMemberName("MARKET")]
	Market,
	[EnumMember(Value = "LIMIT"), JsonStringEnumMemberName("LIMIT")]
	Limit,
	[EnumMember(Value = "STOP"), JsonStringEnumMemberName("STOP")]
	Stop,
	[EnumMember(Value = "MARKET_IF_TOUCHED"), JsonStringEnumMemberName("MARKET_IF_TOUCHED")]
	MarketIfTouched,
	[EnumMember(Value = "TAKE_PROFIT"), JsonStringEnumMemberName("TAKE_PROFIT")]
	TakeProfit,
	[EnumMember(Value = "STOP_LOSS"), JsonStringEnumMemberName("STOP_LOSS")]
	StopLoss,
	[EnumMember(Value = "GUARANTEED_STOP_LOSS"), JsonStringEnumMemberName("GUARANTEED_STOP_LOSS")]
	GuaranteedStopLoss,
	[EnumMember(Value = "TRAILING_STOP_LOSS"), JsonStringEnumMemberName("TRAILING_STOP_LOSS")]
	TrailingStopLoss,
	[EnumMember(Value = "FIXED_PRICE"), JsonStringEnumMemberName("FIXED_PRICE")]
	FixedPrice,
}
