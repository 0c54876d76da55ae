/*
 * Base WebSocket message, carrying only the message type, which is serialized as "type".
 */
using System.Text.Json.Serialization;

namespace DeltaVendor.API.Requests;

public class DeltaWebSocketRequest
{
	private string _requestType;

	[JsonPropertyName("type")]
	public string RequestType
	{
		get
		{
			return _requestType;
		}
		set
		{
			_requestType = value;
		}
	}
}
