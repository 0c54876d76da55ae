/*
 * Builds signed private requests. The constructor joins the base URL and API method and seeds the
 * sorted parameters with the method and the HTTP verb. Callers then chain AddOrUpdateParameter,
 * and GenerateSignature signs the rendered parameters plus a timestamp with the secret. Because
 * the seeded entries sit in the same map, they appear in both the query and the signed string.
 */
using System.Net.Http;
using QuaroTro.API.Extensions;
using QuaroTro.API.RequestBuilders;

namespace QuaroTro.API.RequestBuilders
{
    internal class QuavaBexPrivateRequestBuilder : QuavaBexRequestBaseBuilder
    {
        private const string MethodKey = "method";
        private const string PathKey = "path";
        private readonly string secret;
        private readonly string apiMethod;
        private readonly string fullUrl;
        private readonly HttpMethod requestMethod;

        internal string Url => fullUrl;
        internal HttpMethod Method => requestMethod;
        internal string UrlAndQuery => BuildUrlWithQuery(Url);

        public QuavaBexPrivateRequestBuilder(string baseUrl, string method, HttpMethod httpMethod, string apiSecret)
        {
            // This is plain concatenation with no separator inserted, so "api/" plus "orders"
            // gives "api/orders".
            fullUrl = baseUrl + method;
            requestMethod = httpMethod;
            apiMethod = method;
            secret = apiSecret;

            parameters[MethodKey] = apiMethod;
            // The "path" key receives the verb name, such as "GET", not the URL path.
            parameters[PathKey] = Method.Method;
        }

        internal QuavaBexPrivateRequestBuilder AddOrUpdateParameter(string key, string value)
        {
            AddOrUpdateParameterPrivate(key, value);
            return this;
        }

        internal QuavaBexPrivateRequestBuilder AddOrUpdateParameter(string key, bool value)
        {
            AddOrUpdateParameterPrivate(key, value);
            return this;
        }

        internal QuavaBexPrivateRequestBuilder AddOrUpdateParameter(string key, double value)
        {
            AddOrUpdateParameterPrivate(key, value);
            return this;
        }

        internal QuavaBexPrivateRequestBuilder AddOrUpdateParameter(string key, long value)
        {
            // Long values are stored as their ToString() text and rendered unchanged later.
            AddOrUpdateParameterPrivate(key, value.ToString());
            return this;
        }

        internal string GenerateSignature(long timestamp)
        {
            var toSignBuilder = new System.Text.StringBuilder();

            // GET signs the &-joined query, while other verbs sign the same pairs with no
            // separator. For example, with a=1, method=m, path=GET and timestamp 99 the signed
            // text is "a=1&method=m&path=GET99". A POST builder would sign
            // "a=1method=mpath=POST99".
            if (Method == HttpMethod.Get)
            {
                toSignBuilder.Append(GetParamsQuery());
            }
            else
            {
                toSignBuilder.Append(ConcatParameters(string.Empty));
            }

            // The timestamp is appended directly after the last pair with no delimiter. The same
            // value must be sent with the request for the signature to match.
            toSignBuilder.Append(timestamp);

            return QuavaBexSignatureGenerator.GenerateSignature(secret, toSignBuilder.ToString());
        }

        /// <summary>
        /// Copies the map into a new dictionary and converts bools to "true" or "false". Doubles
        /// are copied without formatting, unlike ConcatParameters.
        /// </summary>
        internal System.Collections.Generic.IDictionary<string, object> GetParametersCopy(bool removeBoltOnAndMethod = true)
        {
            var parametersCopy = new System.Collections.Generic.Dictionary<string, object>();

            foreach (var pair in parameters)
            {
                object convertedValue = pair.Value is bool
                    ? pair.Value.ToString().ToLowerInvariant()
                    : pair.Value is System.Collections.Generic.IEnumerable<System.Collections.Generic.IDictionary<string, string>> ? pair.Value : pair.Value;
                parametersCopy[pair.Key] = convertedValue;
            }

            // Passing false removes the method and path entries; the default true keeps them.
            if (!removeBoltOnAndMethod)
            {
                parametersCopy.Remove(MethodKey);
                parametersCopy.Remove(PathKey);
            }

            return parametersCopy;
        }
    }
}
