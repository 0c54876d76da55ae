/*
 * Ten futures order finish reasons, and an unset value reads as filled.
 */
using System.Reflection;

namespace GateIOVendor.API.REST.Models;

[Obfuscation(Exclude = true)]
enum GateIOFuturesOrderfinishAs
{
	filled,
	cancelled,
	liquidated,
	ioc,
	auto_deleveraged,
	reduce_only,
	stp,
	/// <summary>
	/// The leading underscore is needed because new is a reserved C# keyword.
	/// </summary>
	_new,
	position_closed,
	reduce_out
}
