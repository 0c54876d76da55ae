/*
 * Three trigger-order account kinds, and an unset value reads as normal.
 */
using System.Reflection;

namespace GateIOVendor.API.REST.Models;

/// <summary>
/// 交易类型
/// </summary>
[Obfuscation(Exclude = true)]
enum GateIOSpotPriceTriggeredOrderAccountType
{
	normal,
	margin,
	cross_margin
}
