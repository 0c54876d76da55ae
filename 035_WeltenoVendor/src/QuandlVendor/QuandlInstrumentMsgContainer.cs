/*
 * JSON shape of one dataset search page: the matches under "datasets" read as
 * QuandleInstrumentMsg, and the "meta" object.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace QuandlVendor;

internal class QuandlInstrumentMsgContainer
{
	#region Properties

	[JsonPropertyName( "datasets" )]
	public List<QuandleInstrumentMsg> DataSets { get; set; }

	[JsonPropertyName( "meta" )]
	public MetaInfo Meta { get; set; }

	#endregion
}
