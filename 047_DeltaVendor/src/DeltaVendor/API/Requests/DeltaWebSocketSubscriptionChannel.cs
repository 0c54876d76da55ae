/*
 * JSON model of one subscription channel. The channel name is serialized as "name" and the list of
 * symbols it covers as "symbols".
 */
using System.Text.Json.Serialization;

namespace DeltaVendor.API.Requests;

public class DeltaWebSocketSubscriptionChannel
{
	private string _name;

	private string[] _symbols;

	[JsonPropertyName("name")]
	public string Name
	{
		get
		{
			return _name;
		}
		set
		{
			_name = value;
		}
	}

	[JsonPropertyName("symbols")]
	public string[] Symbols
	{
		get
		{
			return _symbols;
		}
		set
		{
			_symbols = value;
		}
	}
}
