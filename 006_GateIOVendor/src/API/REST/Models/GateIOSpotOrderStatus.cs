using System.Reflection;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace GateIOVendor.API.REST.Models;

/// <summary>
/// 现货订单状态
/// </summary>
[Obfuscation(Exclude = true)]
enum GateIOSpotOrderStatus
{
	/// <summary>
	/// 进行中
	/// </summary>
	open,

	/// <summary>
	/// 已结束
	/// </summary>
	closed,

	/// <summary>
	/// 已取消
	/// </summary>
	cancelled
}
