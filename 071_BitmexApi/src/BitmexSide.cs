/*
 * Order side, serialized as the same text as the member names, Buy or Sell.
 */
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Bitmex.Api
{
	[JsonConverter(typeof(StringEnumConverter))]
	public enum BitmexSide
	{
		[EnumMember(Value = "Buy")]
		Buy,

		[EnumMember(Value = "Sell")]
		Sell
	}
}
