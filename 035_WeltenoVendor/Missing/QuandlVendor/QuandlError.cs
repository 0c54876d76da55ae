using System.Text.Json.Serialization;

namespace QuandlVendor;

/// <summary>
/// The error object of a failed reply; its message is thrown by QuandlAPIClient.SendRequest.
/// </summary>
internal class QuandlError
{
	[JsonPropertyName( "code" )]
	public string Code { get; set; }

	[JsonPropertyName( "message" )]
	public string Message { get; set; }
}
