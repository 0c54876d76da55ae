/*
 * Sends blocking GET requests to the Quandl API and builds their query strings. The Get methods
 * only return URL strings carrying the api key, filters and a fixed list of exclude[] fields that
 * trim the response. A caller passes such a string to SendRequest along with the type to read the
 * JSON into. Keys, codes, queries and periods are inserted into the URLs exactly as given, with no
 * escaping.
 */
using System;
using System.Net.Http;
using System.Net.Http.Json;
using System.Text;
using System.Threading;

namespace QuandlVendor;

internal static class QuandlAPIClient
{
	#region Consts

	internal static string API_DATABASES_ADDRESS = "https://www.quandl.com/api/v3/databases.json";
	internal static string API_DATASETS_ADDRESS = "https://www.quandl.com/api/v3/datasets.json";
	internal static string API_HISTORY_ADRESS = "https://www.quandl.com/api/v3/datasets/";

	private const string API_COLUMN = "api_key";
	private const string QUERY_COLUMN = "query";
	private const string PAGE_COLUMN = "page";
	private const string DATABASE_CODE_COLUMN = "database_code";
	private const string START_DATE_COLUMN = "start_date";
	private const string END_DATE_COLUMN = "end_date";
	private const string COLLAPSE_COLUMN = "collapse";
	private const string PER_PAGE_COLUMN = "per_page";
	#endregion

	#region Methods

	/// <summary>
	/// Blocks the calling thread: Send is synchronous and both JSON reads wait on Result, so
	/// exceptions raised while reading arrive wrapped in AggregateException. On a non-success
	/// status it throws with the message from a quandl_error body. If that is absent it uses the
	/// reason phrase, and failing that the status code.
	/// </summary>
	public static T SendRequest< T >( string requestString, CancellationToken cancellationToken )
	{
		// Each request gets a new client, which is disposed when the method returns.
		using var httpClient = new HttpClient();
		var response = httpClient.Send( new HttpRequestMessage( HttpMethod.Get, requestString ), cancellationToken );

		if( !response.IsSuccessStatusCode )
		{
			// A failure body that isn't valid JSON makes this read throw instead of producing the
			// fallback message.
			string text = response.Content.ReadFromJsonAsync< QuandlResponse >( cancellationToken ).Result?.QuandlError?.Message
						  ?? response.ReasonPhrase
						  ?? response.StatusCode.ToString();

			throw new Exception( text );
		}

		return response.Content.ReadFromJsonAsync< T >( cancellationToken ).Result;
	}

	/// <summary>
	/// Builds a dataset search URL for the query text. It can be limited to one database code
	/// passed as exchange, and page defaults to 1.
	/// </summary>
	public static string GetAllDatabasesForDataset( string apiKey, string dataset, string exchange, int page = 1 )
	{
		var sb = new StringBuilder();
		sb.Append( $"{API_DATASETS_ADDRESS}?" );
		sb.Append( $"{API_COLUMN}={apiKey}" );
		sb.Append( $"&{QUERY_COLUMN}={dataset}" );
		sb.Append( $"&page={page}" );
		sb.Append( "&exclude[]=description&exclude[]=refreshed_at&exclude[]=newest_available_date&exclude[]=oldest_available_date" );
		sb.Append( "&exclude[]=column_names&exclude[]=frequency&exclude[]=type&exclude[]=premium&exclude[]=database_id" );

		// A null or empty exchange leaves database_code off, so the search is not limited to one
		// database.
		if( !string.IsNullOrEmpty( exchange ) )
			sb.Append( $"&{DATABASE_CODE_COLUMN}={exchange}" );

		return sb.ToString();
	}

	/// <summary>
	/// Builds a URL for one page of the databases list.
	/// </summary>
	public static string GetDatabasesForPage( string apiKey, int page, int perPage = -1 )
	{
		var sb = new StringBuilder();
		sb.Append( $"{API_DATABASES_ADDRESS}?" );
		sb.Append( $"{API_COLUMN}={apiKey}" );
		sb.Append( $"&{PAGE_COLUMN}={page}" );

		// The default of -1 leaves per_page off the query.
		if( perPage != -1 )
			sb.Append( $"&{PER_PAGE_COLUMN}={perPage}" );

		sb.Append( "&exclude[]=description&exclude[]=datasets_count&exclude[]=downloads&exclude[]=premium&exclude[]=image" );

		return sb.ToString();
	}

	/// <summary>
	/// Same dataset search as GetAllDatabasesForDataset, except the database code is always sent
	/// and no page is sent.
	/// </summary>
	public static string GetInstrumentRequestString( string apiKey, string database, string dataset )
	{
		var sb = new StringBuilder();
		sb.Append( $"{API_DATASETS_ADDRESS}?" );
		sb.Append( $"{API_COLUMN}={apiKey}" );
		sb.Append( $"&{DATABASE_CODE_COLUMN}={database}" );
		sb.Append( $"&{QUERY_COLUMN}={dataset}" );
		sb.Append( "&exclude[]=description&exclude[]=refreshed_at&exclude[]=newest_available_date&exclude[]=oldest_available_date" );
		sb.Append( "&exclude[]=column_names&exclude[]=frequency&exclude[]=type&exclude[]=premium&exclude[]=database_id" );
		return sb.ToString();
	}

	/// <summary>
	/// Builds a URL for one dataset's rows in ascending order between two dates, with period passed
	/// into collapse as given.
	/// </summary>
	public static string GetHistory( string apiKey, string database, string dataset, DateTime startDate, DateTime endDate, string period )
	{
		var sb = new StringBuilder();
		sb.Append( $"{API_HISTORY_ADRESS}{database}/{dataset}.json?order=asc&" );
		sb.Append( $"{API_COLUMN}={apiKey}" );
		// Only the date part is sent, so the time of day of startDate and endDate has no effect.
		sb.Append( $"&{START_DATE_COLUMN}={startDate.ToString( "yyyy-MM-dd" )}" );
		sb.Append( $"&{END_DATE_COLUMN}={endDate.ToString( "yyyy-MM-dd" )}" );
		sb.Append( $"&{COLLAPSE_COLUMN}={period}" );
		sb.Append( "&exclude[]=limit&exclude[]=transform&exclude[]=column_index&exclude[]=start_date&exclude[]=end_date" );
		sb.Append( "&exclude[]=frequency&exclude[]=id&exclude[]=dataset_code&exclude[]=database_code&exclude[]=name" );
		sb.Append( "&exclude[]=description&exclude[]=refreshed_at&exclude[]=newest_available_date&exclude[]=oldest_available_date" );
		sb.Append( "&exclude[]=type&exclude[]=premium" );

		return sb.ToString();
	}

	#endregion
}
