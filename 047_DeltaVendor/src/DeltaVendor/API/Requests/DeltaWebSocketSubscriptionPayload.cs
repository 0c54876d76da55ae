/*
 * Wraps the array of subscription channels, which is serialized under "channels" inside a
 * subscription message.
 */
using System.Text.Json.Serialization;

namespace DeltaVendor.API.Requests;

public class DeltaWebSocketSubscriptionPayload
{
	private DeltaWebSocketSubscriptionChannel[] _channels;

	[JsonPropertyName("channels")]
	public DeltaWebSocketSubscriptionChannel[] Channels
	{
		get
		{
			return _channels;
		}
		set
		{
			_channels = value;
		}
	}
}
