/*
 * Status values of a bar history reply; the JSON text ok maps to Success and no_data maps to
 * NoData.
 */
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Bitmex.Api
{
	[JsonConverter(typeof(StringEnumConverter))]
	public enum BitmexBarHistoryStatus
	{
		[EnumMember(Value = "ok")]
		Success,
		[EnumMember(Value = "error")]
		Error,
		[EnumMember(Value = "no_data")]
		NoData
	}
}
