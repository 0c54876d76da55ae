/*
 * Subscribe or unsubscribe message. It carries the inherited "type" plus a "payload" that holds
 * the channel entries.
 */
using System.Text.Json.Serialization;

namespace DeltaVendor.API.Requests;

public class DeltaWebSocketSubscriptionRequest : DeltaWebSocketRequest
{
	private DeltaWebSocketSubscriptionPayload _payload;

	[JsonPropertyName("payload")]
	public DeltaWebSocketSubscriptionPayload Payload
	{
		get
		{
			return _payload;
		}
		set
		{
			_payload = value;
		}
	}

	/// <summary>
	/// isSubscribe selects which of two type values is sent. Payload stays null until a caller sets
	/// it.
	/// </summary>
	public DeltaWebSocketSubscriptionRequest(bool isSubscribe)
	{
		base.RequestType = (isSubscribe ? a.x.낒냦() : a.x.낒냔());
	}
}
