/*
 * JSON shape of an error body; SendRequest reads the quandl_error message from it.
 */
using System.Text.Json.Serialization;

namespace QuandlVendor;

internal class QuandlResponse
{
	#region Properties

	[JsonPropertyName( "quandl_error" )]
	public QuandlError QuandlError { get; set; }

	#endregion
}
