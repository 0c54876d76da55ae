using System.Reflection;

namespace GateIOVendor.API.REST.Models;

/// <summary>
/// 有效期
/// </summary>
[Obfuscation(Exclude = true)]
enum GateIOOrderTimeInForce
{
	/// <summary>
	/// 挂单
	/// </summary>
	gtc,
	/// <summary>
	/// 立即成交
	/// </summary>
	ioc,
	/// <summary>
	/// 挂单 只做Maker
	/// </summary>
	poc,
	/// <summary>
	/// 填满
	/// </summary>
	fok
}
