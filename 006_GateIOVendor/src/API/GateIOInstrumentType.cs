using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Reflection;
using System.Runtime.Serialization;

namespace GateIOVendor.API;

/// <summary>
/// 合约类型
/// </summary>
[Obfuscation(Exclude = true)]
[JsonConverter(typeof(StringEnumConverter))]
enum GateIOInstrumentType
{
	/// <summary>
	/// 现货
	/// </summary>
	[EnumMember(Value = "SPOT")] Spot,

	/// <summary>
	/// 合约
	/// </summary>
	[EnumMember(Value = "FUTURES")] Futures
}
