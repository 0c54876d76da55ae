using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Reflection;

namespace GateIOVendor.API;

/// <summary>
/// 合约K线历史类型
/// </summary>
[Obfuscation(Exclude = true)]
[JsonConverter(typeof(StringEnumConverter))]
enum GateIOHistoryType
{
	/// <summary>
	/// 最新成交价
	/// </summary>
	Last,

	/// <summary>
	/// 标记价格
	/// </summary>
	Mark
}
