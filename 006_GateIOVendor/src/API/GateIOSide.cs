using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Reflection;
using System.Runtime.Serialization;

namespace GateIOVendor.API;

/// <summary>
/// 订单方向
/// </summary>
[Obfuscation(Exclude = true)]
[JsonConverter(typeof(StringEnumConverter))]
enum GateIOSide
{
	/// <summary>
	/// 买入
	/// </summary>
	[EnumMember(Value = "buy")] buy,

	/// <summary>
	/// 卖出
	/// </summary>
	[EnumMember(Value = "sell")] sell
}
