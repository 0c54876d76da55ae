/*
 * Five finish kinds, one of them open, and an unset value reads as open.
 */
using System.Reflection;

namespace GateIOVendor.API.Websocket.Models;

/// <summary>
/// 结束类型
/// </summary>
[Obfuscation(Exclude = true)]
enum GateIOSpotOrderWebSocketResponseFinishAs
{
	open,
	filled,
	cancelled,
	ioc,
	stp
}
