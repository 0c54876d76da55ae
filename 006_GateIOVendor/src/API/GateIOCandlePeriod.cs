using System.Runtime.Serialization;
using System.Reflection;

namespace GateIOVendor.API;

/// <summary>
/// Candlestick时间周期枚举（按新API文档）
/// </summary>
[Obfuscation(Exclude = true)]
enum GateIOCandlePeriod
{
	/// <summary>
	/// 10秒
	/// </summary>
	[EnumMember(Value = "10s")] Sec10,

	/// <summary>
	/// 1分钟
	/// </summary>
	[EnumMember(Value = "1m")] Min1,
	/// <summary>
	/// 5分钟
	/// </summary>
	[EnumMember(Value = "5m")] Min5,
	/// <summary>
	/// 15分钟
	/// </summary>
	[EnumMember(Value = "15m")] Min15,
	/// <summary>
	/// 30分钟
	/// </summary>
	[EnumMember(Value = "30m")] Min30,
	/// <summary>
	/// 1小时
	/// </summary>
	[EnumMember(Value = "1h")] Hour1,
	/// <summary>
	/// 4小时
	/// </summary>
	[EnumMember(Value = "4h")] Hour4,
	/// <summary>
	/// 8小时
	/// </summary>
	[EnumMember(Value = "8h")] Hour8,
	/// <summary>
	/// 1天
	/// </summary>
	[EnumMember(Value = "1d")] Day1,
	/// <summary>
	/// 7天
	/// </summary>
	[EnumMember(Value = "7d")] Week1,
	/// <summary>
	/// 30天
	/// </summary>
	[EnumMember(Value = "30d")] Month1
}
