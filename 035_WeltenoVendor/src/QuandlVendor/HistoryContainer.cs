/*
 * JSON wrapper whose "dataset" object is read as HistoryData.
 */
using System.Text.Json.Serialization;

namespace QuandlVendor;

internal class HistoryContainer
{
	#region Properties

	[JsonPropertyName( "dataset" )]
	public HistoryData DataSet { get; set; }

	#endregion
}
