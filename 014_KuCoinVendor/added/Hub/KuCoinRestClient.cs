namespace KuCoinVendor.Hub
{
    using System;
    using System.Net.Http;
    using System.Text;
    using System.Threading;
    using global::KuCoinVendor.API.SpotExchange.Data;
    using global::KuCoinVendor.API.SpotExchange.Models;
    using Newtonsoft.Json;

    /// <summary>
    /// REST client of one environment. Every answer is the exchange's envelope {code, msg, data}; code 200000 is
    /// success (Error.IsSuccess). With credentials, each request is signed (RequestSigner): KC-API-SIGN over
    /// timestamp + method + path and query + body, and the passphrase signed with the secret (key version 2).
    /// </summary>
    internal class KuCoinRestClient : IDisposable
    {
        private readonly HttpClient http = new() { Timeout = TimeSpan.FromSeconds(15) };
        private readonly string baseUrl;
        private readonly KuCoinCredentials credentials;

        public KuCoinRestClient(KuCoinEnvironment environment, KuCoinCredentials credentials = null)
        {
            this.baseUrl = environment.RestUrl.TrimEnd('/');
            this.credentials = credentials;
        }

        public T Get<T>(string pathAndQuery, CancellationToken token, out string error) => this.Send<T>(HttpMethod.Get, pathAndQuery, null, token, out error);

        public T Post<T>(string path, object body, CancellationToken token, out string error) => this.Send<T>(HttpMethod.Post, path, body, token, out error);

        public T Delete<T>(string path, CancellationToken token, out string error) => this.Send<T>(HttpMethod.Delete, path, null, token, out error);

        public T Send<T>(HttpMethod method, string pathAndQuery, object body, CancellationToken token, out string error)
        {
            error = null;
            try
            {
                var uri = new Uri(this.baseUrl + pathAndQuery);
                using var request = new HttpRequestMessage(method, uri);
                string json = body == null ? null : JsonConvert.SerializeObject(body);
                if (json != null)
                    request.Content = new StringContent(json, Encoding.UTF8, "application/json");

                if (this.credentials != null)
                {
                    long timestamp = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
                    request.Headers.Add("KC-API-KEY", this.credentials.ApiKey);
                    request.Headers.Add("KC-API-TIMESTAMP", timestamp.ToString());
                    request.Headers.Add("KC-API-SIGN", RequestSigner.Sign(this.credentials.Secret, timestamp, method, uri, json));
                    request.Headers.Add("KC-API-PASSPHRASE", RequestSigner.Sign(this.credentials.Secret, this.credentials.Passphrase));
                    request.Headers.Add("KC-API-KEY-VERSION", "2");
                }

                using var response = this.http.Send(request, token);
                string text = response.Content.ReadAsStringAsync(token).GetAwaiter().GetResult();
                var result = JsonConvert.DeserializeObject<Result<T>>(text);
                if (result == null)
                {
                    error = $"[{(int)response.StatusCode}] {response.ReasonPhrase}";
                    return default;
                }

                if (!result.IsSuccess)
                {
                    error = result.FormattedMessage ?? $"[{result.Code}]";
                    return default;
                }

                return result.Data;
            }
            catch (Exception ex)
            {
                error = ex.Message;
                return default;
            }
        }

        public void Dispose() => this.http.Dispose();
    }
}
