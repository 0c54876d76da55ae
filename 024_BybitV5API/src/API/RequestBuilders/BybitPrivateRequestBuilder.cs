/*
 * Request builder for authenticated calls: it collects parameters, signs them, and renders them as
 * a query string or a JSON body. GenerateSign joins timestamp, API key and recvWindow with the
 * payload and signs the result with the secret through BybitSignGenerator. The signed payload is
 * built from the same sorted parameters that are sent. Subclasses override GenerateSign and
 * BuildHttpContent to sign and send a different payload.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Text;
using System.Text.Json;

namespace BybitV5API.API.RequestBuilders
{
    public class BybitPrivateRequestBuilder : BybitRequestBaseBuilder
    {
        public string Url { get; }
        public ushort RecvWindow { get; }
        protected readonly string ApiKey;
        protected readonly string SecretKey;

        /// <summary>
        /// Rebuilt from the current parameters on each read, so it carries the same query string
        /// that GenerateSign signs for GET.
        /// </summary>
        public string UrlAndQuery => BuildGetRequest(Url);

        public BybitPrivateRequestBuilder(string url, string apiKey, string secretKey, ushort recvWindow = 60000)
        {
            Url = url;
            ApiKey = apiKey;
            SecretKey = secretKey;
            RecvWindow = recvWindow;
        }

        /// <summary>
        /// Each overload returns the builder so calls can be chained, and a repeated key replaces
        /// the earlier value.
        /// </summary>
        internal BybitPrivateRequestBuilder AddOrUpdateParameter(string key, string value)
        {
            AddOrUpdateParameterPrivate(key, value);
            return this;
        }

        internal BybitPrivateRequestBuilder AddOrUpdateParameter(string key, bool value)
        {
            AddOrUpdateParameterPrivate(key, value);
            return this;
        }

        internal BybitPrivateRequestBuilder AddOrUpdateParameter(string key, double value)
        {
            AddOrUpdateParameterPrivate(key, value);
            return this;
        }

        internal BybitPrivateRequestBuilder AddOrUpdateParameter(string key, long value)
        {
            AddOrUpdateParameterPrivate(key, value.ToString());
            return this;
        }

        internal virtual string GenerateSign(long timestamp, HttpMethod httpMethod)
        {
            StringBuilder dataToSign = new StringBuilder()
                .Append(timestamp)
                .Append(ApiKey)
                .Append(RecvWindow);

            // GET signs the query string exactly as UrlAndQuery sends it, and POST signs the JSON
            // of the string collection. Any other method signs only timestamp, key and recvWindow.
            if (httpMethod == HttpMethod.Get)
            {
                dataToSign.Append(GetParamsQuery());
            }
            else if (httpMethod == HttpMethod.Post)
            {
                dataToSign.Append(JsonSerializer.Serialize(BuildUrlEncodedCollection()));
            }

            return BybitSignGenerator.CreateHexSignature(SecretKey, dataToSign.ToString());
        }

        /// <summary>
        /// Sends the same string collection that GenerateSign serializes for POST, so values
        /// skipped there are absent here too.
        /// </summary>
        internal virtual HttpContent BuildHttpContent(JsonSerializerOptions? jsonSerializeOptions = null)
        {
            return new StringContent(JsonSerializer.Serialize(BuildUrlEncodedCollection(), jsonSerializeOptions), Encoding.UTF8, "application/json");
        }

        /// <summary>
        /// Turns every value into a string, with booleans lower-cased to true or false. Values that
        /// are sequences of string dictionaries are skipped.
        /// </summary>
        internal IDictionary<string, string> BuildUrlEncodedCollection()
        {
            Dictionary<string, string> collection = new Dictionary<string, string>();

            foreach (KeyValuePair<string, object> pair in parameters)
            {
                string value = string.Empty;

                if (pair.Value is bool) value = pair.Value.ToString()!.ToLowerInvariant();
                else if (pair.Value is IEnumerable<IDictionary<string, string>>) continue;
                else value = pair.Value.ToString()!;

                collection[pair.Key] = value;
            }

            return collection;
        }

        /// <summary>
        /// Like BuildUrlEncodedCollection, but keeps sequences of string dictionaries as they are
        /// instead of skipping them.
        /// </summary>
        internal IDictionary<string, object> BuildUrlEncodedPostCollection()
        {
            Dictionary<string, object> collection = new Dictionary<string, object>();

            foreach (KeyValuePair<string, object> pair in parameters)
            {
                object value;

                if (pair.Value is bool) value = pair.Value.ToString()!.ToLowerInvariant();
                else if (pair.Value is IEnumerable<IDictionary<string, string>> array) value = array;
                else value = pair.Value.ToString()!;

                collection[pair.Key] = value;
            }

            return collection;
        }
    }
}
