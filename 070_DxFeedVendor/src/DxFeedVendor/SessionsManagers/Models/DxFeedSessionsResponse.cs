/*
 * Wraps the schedule returned for one schedule id.
 */
using System.Text.Json.Serialization;

namespace DxFeedVendor.SessionsManagers.Models;


class DxFeedSessionsResponse
{
	[JsonPropertyName("schedule")]
	public DxFeedSessionsSchedule Schedule { get; set; }
}
