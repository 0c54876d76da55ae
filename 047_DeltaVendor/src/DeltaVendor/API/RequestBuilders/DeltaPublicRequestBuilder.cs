/*
 * Builds request URLs that carry no signature. A constructor fixes the target URL, and the
 * AddParameter calls fill the inherited sorted parameters and return the builder for chaining.
 * UrlAndQuery or BuildUrl then append the query string made from those parameters.
 */
using System.Text;

using TradingPlatform.BusinessLayer;

namespace DeltaVendor.API.RequestBuilders;

public class DeltaPublicRequestBuilder : DeltaRequestBaseBuilder
{
	private readonly string _url;

	public string Url => _url;

	public string UrlAndQuery => UrlWithQuery(Url);

	public DeltaPublicRequestBuilder(string fullUrl)
	{
		_url = fullUrl;
	}

	/// <summary>
	/// Base URL and path are concatenated as given, with no separator added between them.
	/// </summary>
	public DeltaPublicRequestBuilder(string baseUrl, string path)
		: this(baseUrl + path)
	{
	}

	/// <summary>
	/// Paths are joined with '/' and then appended directly to baseUrl, so "B" with "a" and "b"
	/// gives "Ba/b". A call with a single path binds to the two-string constructor instead.
	/// </summary>
	public DeltaPublicRequestBuilder(string baseUrl, params string[] paths)
		: this(baseUrl, string.Join('/', paths))
	{
	}

	internal DeltaPublicRequestBuilder AddParameter(string key, string value)
	{
		AddOrUpdateParameterPrivate(key, value);
		return this;
	}

	internal DeltaPublicRequestBuilder AddParameter(string key, bool value)
	{
		AddOrUpdateParameterPrivate(key, value);
		return this;
	}

	internal DeltaPublicRequestBuilder AddParameter(string key, double value)
	{
		AddOrUpdateParameterPrivate(key, value);
		return this;
	}

	/// <summary>
	/// The value is stored as its string form, so it never goes through the double formatting in
	/// ConcatParameters.
	/// </summary>
	internal DeltaPublicRequestBuilder AddParameter(string key, long value)
	{
		AddOrUpdateParameterPrivate(key, value.ToString());
		return this;
	}

	/// <summary>
	/// Uses the given base and path rather than Url, but appends the same parameters.
	/// </summary>
	internal string BuildUrl(string baseUrl, string path)
	{
		StringBuilder stringBuilder = new StringBuilder().Append(baseUrl).Append(path);
		return UrlWithQuery(stringBuilder.ToString());
	}
}
