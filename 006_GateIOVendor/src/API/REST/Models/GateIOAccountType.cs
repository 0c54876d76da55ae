/*
 * Four account kinds numbered 0 to 3, so an unset value reads as spot.
 */
using System.Reflection;

namespace GateIOVendor.API.REST.Models;

/// <summary>
/// 币币账户类型
/// </summary>
[Obfuscation(Exclude = true)]
enum GateIOAccountType
{
	spot,
	margin,
	unified,
	cross_margin
}
