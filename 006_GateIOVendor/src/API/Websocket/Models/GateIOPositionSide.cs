/*
 * Position direction. StringEnumConverter writes and reads the lowercase EnumMember texts, which
 * the member names can't be because long and short are C# keywords.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Reflection;
using System.Runtime.Serialization;

namespace GateIOVendor.API.Websocket.Models;

/// <summary>
/// 持仓极性
/// long-看涨；short-看跌
/// </summary>
[Obfuscation(Exclude = true)]
[JsonConverter(typeof(StringEnumConverter))]
enum GateIOPositionSide
{
	[EnumMember(Value = "long")] Long,
	[EnumMember(Value = "short")] Short
}
