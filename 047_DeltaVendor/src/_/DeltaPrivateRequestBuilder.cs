/*
 * Builds requests that need a signature. It keeps the URL, HTTP method and API secret, and
 * collects parameters through chained AddParameter calls. GetSignature concatenates the method,
 * timestamp and URL path with either the query string for GET or the JSON of GetBodyParameters for
 * other methods. It then returns an HMAC-SHA256 hex digest keyed with the secret. The signed text
 * reflects the parameters present when GetSignature runs, so parameters added later are not
 * covered.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Text;
using System.Text.Json;

using TradingPlatform.BusinessLayer;

using DeltaVendor.API.RequestBuilders;

using 냶;

namespace 냎;

internal class DeltaPrivateRequestBuilder : DeltaRequestBaseBuilder
{
    /// <summary>
    /// Used only as the HMAC key in GetSignature.
    /// </summary>
    private readonly string _apiSecret;

    private readonly string _path;

    private readonly JsonSerializerOptions _jsonOptions;

    private readonly string _url;

    private readonly HttpMethod _method;

    internal string Url => _url;

    internal HttpMethod Method => _method;

    internal string UrlAndQuery => UrlWithQuery(Url);

    public DeltaPrivateRequestBuilder(string baseUrl, string path, HttpMethod method, string apiSecret, JsonSerializerOptions jsonOptions)
    {
        // Joined as given, with no separator. The result must be an absolute URL, because
        // GetSignature parses it with Uri.
        _url = baseUrl + path;
        _method = method;
        _path = path;
        _apiSecret = apiSecret;
        _jsonOptions = jsonOptions;
    }

    internal DeltaPrivateRequestBuilder AddParameter(string key, string value)
    {
        AddOrUpdateParameterPrivate(key, value);
        return this;
    }

    internal DeltaPrivateRequestBuilder AddParameter(string key, bool value)
    {
        AddOrUpdateParameterPrivate(key, value);
        return this;
    }

    internal DeltaPrivateRequestBuilder AddParameter(string key, double value)
    {
        AddOrUpdateParameterPrivate(key, value);
        return this;
    }

    /// <summary>
    /// A long binds to the base class's double overload, so it is stored and later formatted as a
    /// double.
    /// </summary>
    internal DeltaPrivateRequestBuilder AddParameter(string key, long value)
    {
        AddOrUpdateParameterPrivate(key, value);
        return this;
    }

    internal DeltaPrivateRequestBuilder AddParameter(string key, object value)
    {
        AddOrUpdateParameterPrivate(key, value);
        return this;
    }

    internal string GetSignature(long timestamp)
    {
        StringBuilder stringBuilder = new StringBuilder().Append(Method.ToString())
                                                         .Append(timestamp)
                                                         .Append(new Uri(Url).AbsolutePath);

        // For GET the query text is signed, including its leading '?', or nothing when there are
        // no parameters. Every other method signs the serialized body instead.
        if (Method == HttpMethod.Get)
        {
            stringBuilder.Append(GetParamsQuery());
        }
        else
        {
            stringBuilder.Append(JsonSerializer.Serialize(GetBodyParameters(), _jsonOptions));
        }

        return HmacSigner.ComputeHmacSha256Hex(_apiSecret, stringBuilder.ToString());
    }

    internal IDictionary<string, object> GetBodyParameters()
    {
        Dictionary<string, object> dictionary = new Dictionary<string, object>();
        foreach (KeyValuePair<string, object> parameter in parameters)
        {
            object obj;
            // Bools become the strings "true" or "false" in the body, not JSON booleans.
            if (parameter.Value is bool)
            {
                obj = parameter.Value.ToString().ToLowerInvariant();
            }
            else
            {
                // Every other value, including sequences of string dictionaries, is kept as the
                // same object.
                obj = (parameter.Value as IEnumerable<IDictionary<string, string>>) ?? parameter.Value;
            }

            dictionary[parameter.Key] = obj;
        }

        return dictionary;
    }
}
