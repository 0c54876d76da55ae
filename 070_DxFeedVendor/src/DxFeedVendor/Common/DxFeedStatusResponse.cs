/*
 * Maps the status field that the JSON responses deriving from this class share.
 */
using DxFeedVendor.Models;
using Newtonsoft.Json;

namespace DxFeedVendor.Common;
class DxFeedStatusResponse
{
	[JsonProperty("status")]
	public DxFeedResponceStatus Status { get; set; }
}
