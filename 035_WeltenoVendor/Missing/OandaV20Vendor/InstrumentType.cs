using System.Runtime.Serialization;
using System.Text.Json.Serialization;

namespace OandaV20Vendor.OandaAPIWrapper.DataTypes;

/// <summary>
/// Instrument types; the EnumMember value is the instrument's "type".
/// </summary>
[JsonConverter(typeof(JsonStringEnumConverter<InstrumentType>))]
internal enum InstrumentType
{
	[EnumMember(Value = "CURRENCY"), JsonStringEnumMemberName("CURRENCY")]
	CURRENCY,
	[EnumMember(Value = "CFD"), JsonStringEnumMemberName("CFD")]
	CFD,
	[EnumMember(Value = "METAL"), JsonStringEnumMemberName("METAL")]
	METAL,
}
