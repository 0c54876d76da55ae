using System.Runtime.Serialization;
using System.Text.Json.Serialization;

namespace OandaV20Vendor.OandaAPIWrapper.DataTypes;

/// <summary>
/// Time in force of an order or order transaction; the EnumMember value is the "timeInForce" of the API.
/// </summary>
[JsonConverter(typeof(JsonStringEnumConverter<TimeInForceOanda>))]
internal enum TimeInForceOanda
{
	[EnumMember(Value = "GTC"), JsonStringEnumMemberName("GTC")]
	GTC,
	[EnumMember(Value = "GTD"), JsonStringEnumMemberName("GTD")]
	GTD,
	[EnumMember(Value = "GFD"), JsonStringEnumMemberName("GFD")]
	GFD,
	[EnumMember(Value = "FOK"), JsonStringEnumMemberName("FOK")]
	FOK,
	[EnumMember(Value = "IOC"), JsonStringEnumMemberName("IOC")]
	IOC,
}
