using System.Text.Json.Serialization;

namespace QuandlVendor;

/// <summary>
/// One database of the databases page; its code becomes an exchange (written from DataBasesContainer and
/// QuandlVendor.GetExchanges).
/// </summary>
internal class DataBase
{
	[JsonPropertyName( "database_code" )]
	public string DataBaseCode { get; set; }
}
