/*
 * Request body for the schedule fetch: start and stop days as yyyy-MM-dd text, the schedule ids,
 * and a time zone name.
 */
using System;
using System.Text.Json.Serialization;

namespace DxFeedVendor.SessionsManagers.Models;

class DxFeedGetSettionsRequest
{
	[JsonPropertyName("start")]
	public string Start { get; set; }
	
	[JsonPropertyName("stop")]
	public string Stop { get; set; }

	[JsonPropertyName("schedules")]
	public string[] Schedules { get; set; }

	[JsonPropertyName("tz")]
	public string TimeZone { get; set; }
}
