using System;
using Newtonsoft.Json;

namespace DxFeedVendor.Common;

class DxFeedLoginResponse
{
	[JsonProperty("token")]
	public string AccessToken { get; set; }

	[JsonProperty("reason")]
	public string Reason { get; set; }

	[JsonProperty("status")]
	public string Status { get; set; }

	/// <summary>
	/// The details field carries the subscription codes that DxFeedSubscriptions reads.
	/// </summary>
	[JsonProperty("details")]
	public string[] ActiveSubscriptions { get; set; }

	/// <summary>
	/// Returns true if attempt to login was Ok
	/// </summary>
	public bool IsOk => Status?.Equals(a.z.낚낸(), StringComparison.InvariantCulture) ?? default;
}
