/*
 * Operation names for socket commands; Authorize is written as authKeyExpires, so its member name
 * differs from its wire text.
 */
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Bitmex.Api
{
	[JsonConverter(typeof(StringEnumConverter))]
	public enum BitmexCommandType
	{
		[EnumMember(Value = "subscribe")]
		Subscribe,

		[EnumMember(Value = "unsubscribe")]
		Unsubscribe,

		[EnumMember(Value = "authKeyExpires")]
		Authorize
	}
}
