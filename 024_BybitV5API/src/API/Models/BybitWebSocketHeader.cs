/*
 * Binds a timestamp, a receive window and a referer under header-style JSON names, with the
 * referer defaulting to a fixed string.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Models;

public class BybitWebSocketHeader
{
	[JsonPropertyName("X-BAPI-TIMESTAMP")]
	public long Timestamp { get; set; }

	[JsonPropertyName("X-BAPI-RECV-WINDOW")]
	public int RecvWindow { get; set; }

	[JsonPropertyName("Referer")]
	public string Referer { get; set; } = "Mitano";
}
