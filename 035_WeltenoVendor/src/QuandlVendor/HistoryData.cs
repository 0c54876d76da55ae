/*
 * JSON shape of a history dataset: the column names, data rows read as lists of strings, the
 * collapse period, the sort order and the database id.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace QuandlVendor;

internal class HistoryData
{
	#region Properties

	[JsonPropertyName( "column_names" )]
	public List<string> ColumnNames { get; set; }

	[JsonPropertyName( "data" )]
	public List<List<string>> ColumnData { get; set; }

	[JsonPropertyName( "collapse" )]
	public string Period { get; set; }

	[JsonPropertyName( "order" )]
	public string Order { get; set; }

	[JsonPropertyName( "database_id" )]
	public string DataBaseId { get; set; }

	#endregion
}
