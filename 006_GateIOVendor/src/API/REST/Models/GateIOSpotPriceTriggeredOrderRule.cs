/*
 * Two trigger price rules, and an unset value reads as larger.
 */
using System.Reflection;

namespace GateIOVendor.API.REST.Models;

/// <summary>
/// 触发价格条件
/// </summary>
[Obfuscation(Exclude = true)]
enum GateIOSpotPriceTriggeredOrderRule
{
	larger,
	less
}
