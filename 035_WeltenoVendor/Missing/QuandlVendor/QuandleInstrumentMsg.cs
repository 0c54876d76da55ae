using System.Text.Json.Serialization;

namespace QuandlVendor;

/// <summary>
/// One dataset of a search reply: it becomes a symbol "dataset@database" (written from QuandlVendor).
/// </summary>
internal class QuandleInstrumentMsg
{
	[JsonPropertyName( "dataset_code" )]
	public string DataSetCode { get; set; }

	[JsonPropertyName( "database_code" )]
	public string DataBaseCode { get; set; }

	[JsonPropertyName( "name" )]
	public string Name { get; set; }
}
