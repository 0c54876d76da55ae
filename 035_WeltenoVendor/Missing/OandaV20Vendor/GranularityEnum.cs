using System.Runtime.Serialization;
using System.Text.Json.Serialization;

namespace OandaV20Vendor.OandaAPIWrapper.DataTypes;

/// <summary>
/// Candle granularities; the EnumMember value is the query value of the candles request (Rest.GetCandles).
/// </summary>
[JsonConverter(typeof(JsonStringEnumConverter<GranularityEnum>))]
internal enum GranularityEnum
{
	[EnumMember(Value = "S5"), JsonStringEnumMemberName("S5")]
	S5,
	[EnumMember(Value = "S10"), JsonStringEnumMemberName("S10")]
	S10,
	[EnumMember(Value = "S15"), JsonStringEnumMemberName("S15")]
	S15,
	[EnumMember(Value = "S30"), JsonStringEnumMemberName("S30")]
	S30,
	[EnumMember(Value = "M1"), JsonStringEnumMemberName("M1")]
	M1,
	[EnumMember(Value = "M2"), JsonStringEnumMemberName("M2")]
	M2,
	[EnumMember(Value = "M3"), JsonStringEnumMemberName("M3")]
	M3,
	[EnumMember(Value = "M4"), JsonStringEnumMemberName("M4")]
	M4,
	[EnumMember(Value = "M5"), JsonStringEnumMemberName("M5")]
	M5,
	[EnumMember(Value = "M10"), JsonStringEnumMemberName("M10")]
	M10,
	[EnumMember(Value = "M15"), JsonStringEnumMemberName("M15")]
	M15,
	[EnumMember(Value = "M30"), JsonStringEnumMemberName("M30")]
	M30,
	[EnumMember(Value = "H1"), JsonStringEnumMemberName("H1")]
	H1,
	[EnumMember(Value = "H2"), JsonStringEnumMemberName("H2")]
	H2,
	[EnumMember(Value = "H3"), JsonStringEnumMemberName("H3")]
	H3,
	[EnumMember(Value = "H4"), JsonStringEnumMemberName("H4")]
	H4,
	[EnumMember(Value = "H6"), JsonStringEnumMemberName("H6")]
	H6,
	[EnumMember(Value = "H8"), JsonStringEnumMemberName("H8")]
	H8,
	[EnumMember(Value = "H12"), JsonStringEnumMemberName("H12")]
	H12,
	[EnumMember(Value = "D"), JsonStringEnumMemberName("D")]
	D,
	[EnumMember(Value = "W"), JsonStringEnumMemberName("W")]
	W,
	[EnumMember(Value = "M"), JsonStringEnumMemberName("M")]
	M,
}
