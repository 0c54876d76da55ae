/*
 * Three spot order event kinds, and an unset value reads as put.
 */
using System.Reflection;

namespace GateIOVendor.API.Websocket.Models;

/// <summary>
/// 事件类型
/// </summary>
[Obfuscation(Exclude = true)]
enum GateIOSpotOrderWebSocketResponseEvent
{
	put,
	update,
	finish
}
