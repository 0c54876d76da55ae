/*
 * Bar sizes for history requests, written and read as their EnumMember text through
 * StringEnumConverter. Sizes below one day are plain minute counts, so Hour4 is sent as 240.
 */
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Bitmex.Api
{
	[JsonConverter(typeof(StringEnumConverter))]
	public enum BitmexBarHistoryResolution
	{
		[EnumMember(Value = "1")]
		Minute1,

		[EnumMember(Value = "3")]
		Minute3,

		[EnumMember(Value = "5")]
		Minute5,

		[EnumMember(Value = "15")]
		Minute15,

		[EnumMember(Value = "30")]
		Minute30,

		[EnumMember(Value = "60")]
		Hour1,

		[EnumMember(Value = "120")]
		Hour2,

		[EnumMember(Value = "180")]
		Hour3,

		[EnumMember(Value = "240")]
		Hour4,

		[EnumMember(Value = "360")]
		Hour6,

		[EnumMember(Value = "720")]
		Hour12,

		/// <summary>
		/// From here the text changes from a minute count to a count plus a letter, so Day3 is sent
		/// as 3D rather than a number of minutes.
		/// </summary>
		[EnumMember(Value = "1D")]
		Day1,

		[EnumMember(Value = "3D")]
		Day3,

		[EnumMember(Value = "1W")]
		Week1,

		[EnumMember(Value = "2W")]
		Week2,

		[EnumMember(Value = "1M")]
		Month1
	}
}
