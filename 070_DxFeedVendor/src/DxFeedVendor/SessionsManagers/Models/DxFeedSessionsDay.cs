/*
 * Binds one calendar day: the date text arrives under the JSON key "id", alongside holiday and
 * short-day flags and that day's sessions.
 */
using System.Text.Json.Serialization;

namespace DxFeedVendor.SessionsManagers.Models;

class DxFeedSessionsDay
{
	[JsonPropertyName("id")]
	public string Date { get; set; }

	[JsonPropertyName("isHoliday")]
	public bool IsHoliday { get; set; }

	[JsonPropertyName("isShort")]
	public bool IsShort { get; set; }

	[JsonPropertyName("sessions")]
	public DxFeedSession[] Sessions { get; set; }
}
