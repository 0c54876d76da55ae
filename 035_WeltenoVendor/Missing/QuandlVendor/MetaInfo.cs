using System.Text.Json.Serialization;

namespace QuandlVendor;

/// <summary>
/// Paging meta of a list reply; NextPage is null on the last page (written from QuandlVendor's search loop).
/// </summary>
internal class MetaInfo
{
	[JsonPropertyName( "next_page" )]
	public int? NextPage { get; set; }
}
