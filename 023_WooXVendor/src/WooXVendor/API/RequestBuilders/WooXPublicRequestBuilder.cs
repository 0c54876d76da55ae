/*
 * Fluent builder for public request URLs. Each AddParameter overload stores its value in the
 * inherited sorted parameter map under the key, replacing any earlier value, and returns the same
 * builder. BuildUrl joins the base URL and path, and the inherited BuildUrl then appends '?' and
 * the query.
 */
using System.Text;

#nullable disable

namespace WooXVendor.API.RequestBuilders
{
	public class WooXPublicRequestBuilder : WooXRequestBaseBuilder
	{
		internal WooXPublicRequestBuilder AddParameter(string key, string value)
		{
			this.AddOrUpdateParameterPrivate(key, value);
			return this;
		}

		internal WooXPublicRequestBuilder AddParameter(string key, bool value)
		{
			this.AddOrUpdateParameterPrivate(key, value);
			return this;
		}

		internal WooXPublicRequestBuilder AddParameter(string key, double value)
		{
			this.AddOrUpdateParameterPrivate(key, value);
			return this;
		}

		internal WooXPublicRequestBuilder AddParameter(string key, long value)
		{
			this.AddOrUpdateParameterPrivate(key, value.ToString());
			return this;
		}

		internal string BuildUrl(string baseUrl, string path)
		{
			StringBuilder stringBuilder = new StringBuilder().Append(baseUrl).Append(path);
			return this.BuildUrl(stringBuilder.ToString());
		}
	}
}
