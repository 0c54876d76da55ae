/*
 * Builds unsigned public request URLs from a fixed URL plus sorted query parameters added through
 * chained AddOrUpdateParameter calls.
 */
using System.Text;

namespace QuaroTro.API.RequestBuilders
{
	public class QuavaBexPublicRequestBuilder : QuavaBexRequestBaseBuilder
	{
		private readonly string requestUrl;

		public string Url => requestUrl;
		/// <summary>
		/// Even with no parameters this ends in '?'.
		/// </summary>
		public string UrlAndQuery => BuildUrlWithQuery(Url);

		public QuavaBexPublicRequestBuilder(string url)
		{
			requestUrl = url;
		}

		internal QuavaBexPublicRequestBuilder AddOrUpdateParameter(string key, string value)
		{
			AddOrUpdateParameterPrivate(key, value);
			return this;
		}

		internal QuavaBexPublicRequestBuilder AddOrUpdateParameter(string key, bool value)
		{
			AddOrUpdateParameterPrivate(key, value);
			return this;
		}

		internal QuavaBexPublicRequestBuilder AddOrUpdateParameter(string key, double value)
		{
			AddOrUpdateParameterPrivate(key, value);
			return this;
		}

		internal QuavaBexPublicRequestBuilder AddOrUpdateParameter(string key, long value)
		{
			AddOrUpdateParameterPrivate(key, value.ToString());
			return this;
		}

		/// <summary>
		/// Appends id directly to path before the query. For example, "candles/" and "X" with
		/// limit=5 give "candles/X?limit=5".
		/// </summary>
		internal string BuildUrlWithQuery(string path, string id)
		{
			StringBuilder url = new StringBuilder().Append(path).Append(id);
			return BuildUrlWithQuery(url.ToString());
		}
	}
}
