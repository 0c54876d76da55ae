namespace GateIOVendor
{
    using System;
    using System.Globalization;
    using System.Linq;
    using System.Net.Http;
    using System.Security.Cryptography;
    using System.Text;
    using System.Threading;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    /// <summary>
    /// The REST client of a connection (APIv4 under /api/v4). With a key and secret every request is signed: headers
    /// KEY, Timestamp (Unix seconds) and SIGN = hex HMAC-SHA512 over "METHOD\npath\nquery\nhex(SHA512(body))\ntimestamp".
    /// An answer with a "label" is the exchange's error.
    /// </summary>
    internal class GateIO_Public_API_Client : IDisposable
    {
        private const string Prefix = "/api/v4";
        private readonly HttpClient http = new() { Timeout = TimeSpan.FromSeconds(15) };
        private readonly string apiKey;
        private readonly string secret;

        public GateIO_Public_API_Client(APISettings settings, string apiKey = null, string secret = null)
        {
            this.Settings = settings;
            this.apiKey = apiKey;
            this.secret = secret;
        }

        public APISettings Settings { get; }

        public bool IsPrivate => !string.IsNullOrEmpty(this.apiKey) && !string.IsNullOrEmpty(this.secret);

        public JToken Get(string path, string query, CancellationToken token, out string error) => this.Send(HttpMethod.Get, path, query, null, token, out error);

        public JToken Post(string path, object body, CancellationToken token, out string error) => this.Send(HttpMethod.Post, path, null, body, token, out error);

        public JToken Delete(string path, string query, CancellationToken token, out string error) => this.Send(HttpMethod.Delete, path, query, null, token, out error);

        public JToken Send(HttpMethod method, string path, string query, object body, CancellationToken token, out string error)
        {
            error = null;
            try
            {
                string fullPath = Prefix + path;
                var uri = new Uri(this.Settings.RestEndpoint.TrimEnd('/') + fullPath + (string.IsNullOrEmpty(query) ? string.Empty : "?" + query));
                using var request = new HttpRequestMessage(method, uri);
                string json = body == null ? string.Empty : JsonConvert.SerializeObject(body);
                if (body != null)
                    request.Content = new StringContent(json, Encoding.UTF8, "application/json");
                request.Headers.Add("Accept", "application/json");

                if (this.IsPrivate)
                {
                    string timestamp = DateTimeOffset.UtcNow.ToUnixTimeSeconds().ToString(CultureInfo.InvariantCulture);
                    request.Headers.Add("KEY", this.apiKey);
                    request.Headers.Add("Timestamp", timestamp);
                    request.Headers.Add("SIGN", Sign(this.secret, method.Method, fullPath, query ?? string.Empty, json, timestamp));
                }

                using var response = this.http.Send(request, token);
                string text = response.Content.ReadAsStringAsync(token).GetAwaiter().GetResult();
                var result = string.IsNullOrWhiteSpace(text) ? null : JToken.Parse(text);
                if (result is JObject o && o["label"] != null)
                {
                    error = $"{o["label"]}: {o["message"]}";
                    return null;
                }

                if (!response.IsSuccessStatusCode)
                {
                    error = $"[{(int)response.StatusCode}] {response.ReasonPhrase}";
                    return null;
                }

                return result;
            }
            catch (Exception ex)
            {
                error = ex.Message;
                return null;
            }
        }

        public static string Sign(string secret, string method, string path, string query, string body, string timestamp)
        {
            string bodyHash = Convert.ToHexString(SHA512.HashData(Encoding.UTF8.GetBytes(body ?? string.Empty))).ToLowerInvariant();
            string payload = string.Join("\n", method, path, query, bodyHash, timestamp);
            using var hmac = new HMACSHA512(Encoding.UTF8.GetBytes(secret));
            return Convert.ToHexString(hmac.ComputeHash(Encoding.UTF8.GetBytes(payload))).ToLowerInvariant();
        }

        public static double D(JToken token) => token == null || token.Type == JTokenType.Null ? 0 : double.Parse(token.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture);

        public void Dispose() => this.http.Dispose();
    }
}
