/*
 * Builder for unauthenticated requests: parameters go into the inherited sorted dictionary and
 * come out only as a query string, with no signing. The AddOrUpdateParameter overloads return the
 * builder for chaining and pass values through the base class conversions.
 */
using System.Text;

namespace BybitV5API.API.RequestBuilders;

public class BybitPublicRequestBuilder : BybitRequestBaseBuilder {

    public string Url { get; }

    public string UrlAndQuery => BuildGetRequest(Url);

    public BybitPublicRequestBuilder(string url) { Url = url; }

    internal BybitPublicRequestBuilder AddOrUpdateParameter(string key,
                                                            string value) {
        AddOrUpdateParameterPrivate(key, value);
        return this;
    }

    internal BybitPublicRequestBuilder AddOrUpdateParameter(string key,
                                                            bool value) {
        AddOrUpdateParameterPrivate(key, value);
        return this;
    }

    internal BybitPublicRequestBuilder AddOrUpdateParameter(string key,
                                                            double value) {
        AddOrUpdateParameterPrivate(key, value);
        return this;
    }

    internal BybitPublicRequestBuilder AddOrUpdateParameter(string key,
                                                            long value) {
        AddOrUpdateParameterPrivate(key, value.ToString());
        return this;
    }

    /// <summary>
    /// Joins url and endpoint with no separator, so the endpoint needs its own leading slash, e.g.
    /// a base URL plus /path, followed by ? and the query.
    /// </summary>
    internal string BuildGetRequest(string url, string endpoint) {
        StringBuilder builder = new StringBuilder().Append(url).Append(endpoint);
        return BuildGetRequest(builder.ToString());
    }
}
