using System.Net.Http;
using Newtonsoft.Json;

namespace KrakenAPI
{
    /// <summary>
    /// The vendor's client of the exchange's public REST API (GET /{version}/public/...). Every reply is the
    /// {"error":[...],"result":...} envelope; the caller checks the errors. A non-success status throws.
    /// The address comes from <see cref="BaseUrl"/> (the exchange's, unless a setting points it elsewhere).
    /// </summary>
    internal sealed class KrakenApiClient : IDisposable
    {
        /// <summary>Where the client sends its requests; read when a client is created.</summary>
        internal static string BaseUrl { get; set; } = "https://api.kraken.com";

        private readonly string baseUrl;
        private readonly int apiVersion;
        private readonly HttpClient httpClient;

        /// <param name="timeoutSeconds">How long one request may take.</param>
        /// <param name="apiVersion">The API version written into every path (the public API is version 0).</param>
        public KrakenApiClient(int timeoutSeconds, int apiVersion)
        {
            this.baseUrl = BaseUrl.TrimEnd('/');
            this.apiVersion = apiVersion;
            this.httpClient = new HttpClient { Timeout = TimeSpan.FromSeconds(timeoutSeconds) };
        }

        public ApiResponse<Dictionary<string, AssetInfo>> GetAssets(CancellationToken token)
            => this.Get<Dictionary<string, AssetInfo>>("Assets", token);

        public ApiResponse<Dictionary<string, AssetPairInfo>> GetAssetPairs(CancellationToken token)
            => this.Get<Dictionary<string, AssetPairInfo>>("AssetPairs", token);

        /// <summary>The pair's recent best bid/ask rows (time, bid, ask), from <paramref name="since"/> when given.</summary>
        public ApiResponse<SpreadResult> GetTickers(string pair, long? since, CancellationToken token)
            => this.Get<SpreadResult>("Spread?pair=" + Uri.EscapeDataString(pair) + (since.HasValue ? "&since=" + since.Value : string.Empty), token);

        public ApiResponse<KrakenTradeResponse> GetTrades(string pair, long? since, CancellationToken token)
            => this.Get<KrakenTradeResponse>("Trades?pair=" + Uri.EscapeDataString(pair) + (since.HasValue ? "&since=" + since.Value : string.Empty), token);

        /// <summary>Bars of <paramref name="interval"/> minutes.</summary>
        public ApiResponse<OhlcResult> GetOhlc(string pair, int? interval, CancellationToken token)
            => this.Get<OhlcResult>("OHLC?pair=" + Uri.EscapeDataString(pair) + (interval.HasValue ? "&interval=" + interval.Value : string.Empty), token);

        public ApiResponse<OrderBookResult> GetOrderBook(string pair, int? count, CancellationToken token)
            => this.Get<OrderBookResult>("Depth?pair=" + Uri.EscapeDataString(pair) + (count.HasValue ? "&count=" + count.Value : string.Empty), token);

        private ApiResponse<T> Get<T>(string path, CancellationToken token)
        {
            var uri = new Uri($"{this.baseUrl}/{this.apiVersion}/public/{path}");
            using var response = this.httpClient.Send(new HttpRequestMessage(HttpMethod.Get, uri), token);
            if (!response.IsSuccessStatusCode)
                throw new Exception(response.ReasonPhrase ?? response.StatusCode.ToString());

            using var stream = response.Content.ReadAsStream(token);
            using var streamReader = new StreamReader(stream);
            using var jsonReader = new JsonTextReader(streamReader);
            return new JsonSerializer().Deserialize<ApiResponse<T>>(jsonReader);
        }

        public void Dispose() => this.httpClient.Dispose();
    }
}
