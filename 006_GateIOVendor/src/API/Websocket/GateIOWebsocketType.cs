using System.Reflection;

namespace GateIOVendor.API.Websocket;

/// <summary>
/// Websocket 连接类型
/// </summary>
[Obfuscation(Exclude = true)]
enum GateIOWebsocketType
{
	/// <summary>
	/// Members are declared in the same order as the instrument type enum, Spot then Futures.
	/// </summary>
	Spot,
	Futures
}
