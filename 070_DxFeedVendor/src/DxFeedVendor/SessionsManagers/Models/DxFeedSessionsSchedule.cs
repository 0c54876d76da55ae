/*
 * Binds a named schedule: its name labels sessions and containers, and its days feed the grouping.
 */
using System.Text.Json.Serialization;

namespace DxFeedVendor.SessionsManagers.Models;

class DxFeedSessionsSchedule
{
	[JsonPropertyName("name")]
	public string Name { get; set; }
	
	[JsonPropertyName("timeZone")]
	public string TimeZoneName { get; set; }

	[JsonPropertyName("days")]
	public DxFeedSessionsDay[] Days { get; set; }
}
