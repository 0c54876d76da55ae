using System.Reflection;

namespace GateIOVendor.API.REST.Models;

/// <summary>
/// 成交角色
/// </summary>
[Obfuscation(Exclude = true)]
enum GateIOSpotPersonalTradeRole
{
	/// <summary>
	/// 吃单方
	/// </summary>
	taker,

	/// <summary>
	/// 挂单方
	/// </summary>
	maker
}
