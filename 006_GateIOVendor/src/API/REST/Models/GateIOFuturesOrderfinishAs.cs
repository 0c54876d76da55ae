using System.Reflection;

namespace GateIOVendor.API.REST.Models;

[Obfuscation(Exclude = true)]
enum GateIOFuturesOrderfinishAs
{
	/// <summary>
	/// The name _new carries a leading underscore because new is a C# keyword.
	/// </summary>
	filled,
	cancelled,
	liquidated,
	ioc,
	autoDeleveraged,
	reduceOnly,
	stp,
	_new
}
