/*
 * JSON shape of one databases listing page: the entries under "databases" and the "meta" object as
 * MetaInfo.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace QuandlVendor;

internal class DataBasesContainer
{
	#region Properties

	[JsonPropertyName( "databases" )]
	public List<DataBase> DataBases { get; set; }

	[JsonPropertyName( "meta" )]
	public MetaInfo Meta { get; set; }

	#endregion
}
