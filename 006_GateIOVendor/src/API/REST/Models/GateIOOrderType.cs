using System.Reflection;

namespace GateIOVendor.API.REST.Models;

/// <summary>
/// 订单类型
/// </summary>
[Obfuscation(Exclude = true)]
enum GateIOOrderType
{
	/// <summary>
	/// 限价单
	/// </summary>
	limit,
	/// <summary>
	/// 市价单
	/// </summary>
	market
}
