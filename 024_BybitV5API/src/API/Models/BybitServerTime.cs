/*
 * Maps the JSON property timeNano onto a single long value.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Models;

public class BybitServerTime
{
	[JsonPropertyName("timeNano")]
	public long TimeNano { get; set; }
}
