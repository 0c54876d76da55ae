/*
 * Maps the action strings of streamed data messages to enum values; StringEnumConverter reads and
 * writes the EnumMember text in both directions.
 */
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Bitmex.Api
{
	[JsonConverter(typeof(StringEnumConverter))]
	public enum BitmexActionType
	{
		[EnumMember(Value = "partial")]
		Partial,

		[EnumMember(Value = "update")]
		Update,

		[EnumMember(Value = "insert")]
		Insert,

		[EnumMember(Value = "delete")]
		Delete
	}
}
