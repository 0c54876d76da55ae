// The Bitfinex API library's entry (Bitfinex.API.Abstractions), absent from the repository: written from what
// BitfinexMarketDataVendor and its base call. One object holds the public REST v1 and v2 clients and the public
// WebSocket client; their addresses come from the connection's settings.
using Bitfinex.API;

namespace Bitfinex.API.Abstractions
{
    public class BitfinexApi : IDisposable
    {
        private readonly HttpClient httpClient;

        public BitfinexApi(string restUrl, string webSocketUrl)
        {
            httpClient = new HttpClient { BaseAddress = new Uri(restUrl.TrimEnd('/') + "/"), Timeout = TimeSpan.FromSeconds(30) };
            RestApiV1 = new RestApiV1(httpClient);
            PublicRestApiV2 = new PublicRestApiV2(httpClient);
            PublicWebSocketApi = new PublicWebSocketApi(new Uri(webSocketUrl));
        }

        public RestApiV1 RestApiV1 { get; }

        public PublicRestApiV2 PublicRestApiV2 { get; }

        public PublicWebSocketApi PublicWebSocketApi { get; }

        public void Dispose()
        {
            PublicWebSocketApi.Disconnect();
            httpClient.Dispose();
        }
    }

    /// <summary>An error the exchange answered (its ["error", code, text] form).</summary>
    public class BitfinexApiException : Exception
    {
        public BitfinexApiException(int code, string message) : base(message) => Code = code;

        public int Code { get; }
    }

    /// <summary>The exchange refused the request for its rate limit (HTTP 429 or "ratelimit").</summary>
    public class BitfinexRateLimitException : BitfinexApiException
    {
        public BitfinexRateLimitException(int code, string message) : base(code, message)
        {
        }
    }
}
