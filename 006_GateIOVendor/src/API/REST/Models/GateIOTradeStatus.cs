using System.Reflection;

namespace GateIOVendor.API.REST.Models;

/// <summary>
/// 交易状态
/// </summary>
[Obfuscation(Exclude = true)]
enum GateIOTradeStatus
{
	/// <summary>
	/// 可买入
	/// </summary>
	buyable,
	/// <summary>
	/// 可卖出
	/// </summary>
	sellable,
	/// <summary>
	/// 可买入/可卖出
	/// </summary>
	tradable,
	/// <summary>
	/// 不可交易
	/// </summary>
	untradable
}
