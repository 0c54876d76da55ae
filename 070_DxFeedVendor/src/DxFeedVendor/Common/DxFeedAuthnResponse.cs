/*
 * Maps the JSON of an authentication reply. FormattedError renders the error as "[reason] message"
 * and drops whichever part is empty.
 */
using Newtonsoft.Json;

namespace DxFeedVendor.Common;

class DxFeedAuthnResponse
{
	[JsonProperty("id")]
	public string Id { get; set; }

	[JsonProperty("email")]
	public string Email { get; set; }

	[JsonProperty("reason")]
	public string Reason { get; internal set; }

	[JsonProperty("message")]
	public string Message { get; internal set; }

	public string FormattedError
	{
		get
		{
			var builder = new System.Text.StringBuilder();
			if (!string.IsNullOrEmpty(Reason))
				builder.Append('[').Append(Reason).Append(']').Append(' ');

			if (!string.IsNullOrEmpty(Message))
				builder.Append(Message);

			return builder.ToString();
		}
	}

	/// <summary>
	/// Only a non-empty message counts as an error; a reason with no message does not.
	/// </summary>
	public bool HasError => !string.IsNullOrEmpty(Message);
}
