/*
 * Two futures order states, and an unset value reads as open.
 */
using System.Reflection;

namespace GateIOVendor.API.REST.Models;

[Obfuscation(Exclude = true)]
enum GateIOFuturesOrderStatus
{
	open,
	finished
}
