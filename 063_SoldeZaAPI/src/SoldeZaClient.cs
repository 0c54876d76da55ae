/*
 * Builds one HttpClient over a SoldeZaHttpHandler and creates all five Refit API clients on it, so
 * they share the handler's token and device id and one JSON setup. JwtToken and DeviceId read and
 * write straight through to that handler, so setting them after construction affects the next
 * request of every API. CreateStream builds the websocket URL from the config and the current
 * token. The static Log event collects traffic lines from every client instance.
 */
using System;
using System.Net.Http;
using Refit;

namespace SoldeZa.API
{
    public class SoldeZaClient
    {
        private readonly SoldeZaConfig config;
        private readonly SoldeZaHttpHandler httpHandler;

        public ISoldeZaSymbolsApi SymbolsApi { get; }
        public ISoldeZaMarketDataApi MarketDataApi { get; }
        public ISoldeZaAuthenticationApi AuthenticationApi { get; }
        public ISoldeZaAccountingApi AccountingApi { get; }
        public ISoldeZaTradingApi TradingApi { get; }
        
        public string JwtToken
        {
            get => httpHandler.JwtToken;
            set => httpHandler.JwtToken = value;
        }
        
        public string DeviceId
        {
            get => httpHandler.DeviceId;
            set => httpHandler.DeviceId = value;
        }

        /// <summary>
        /// Logging event
        /// </summary>
        public static event Action<string> Log;

        public SoldeZaClient(SoldeZaConfig config)
        {
            this.config = config;

            httpHandler = new SoldeZaHttpHandler();

            var httpClient = new HttpClient(httpHandler) 
            { 
                BaseAddress = new Uri(this.config.BaseRestUrl) 
            };

            // Null properties are left out of serialized request bodies instead of being sent as
            // null.
            var refitSettings = new RefitSettings
            {
                ContentSerializer = new Refit.NewtonsoftJsonContentSerializer(
                    new Newtonsoft.Json.JsonSerializerSettings
                    {
                        NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                    })
            };
            
            SymbolsApi = RestService.For<ISoldeZaSymbolsApi>(httpClient, refitSettings);
            MarketDataApi = RestService.For<ISoldeZaMarketDataApi>(httpClient, refitSettings);
            AuthenticationApi = RestService.For<ISoldeZaAuthenticationApi>(httpClient, refitSettings);
            AccountingApi = RestService.For<ISoldeZaAccountingApi>(httpClient, refitSettings);
            TradingApi = RestService.For<ISoldeZaTradingApi>(httpClient, refitSettings);
        }

        /// <summary>
        /// Create a new websocket stream to monitor values
        /// </summary>
        /// <param name="pairs">The currency pairs to monitor in the stream</param>
        public SoldeZaStream CreateStream(string[] pairs)
        {
            // Without a token, only the pairs go in the query; with one, the token value is
            // DeviceId and JwtToken joined by a colon. Example: pairs { "A", "B" }, token "t" and
            // device "d" give ?token=d:t&pairs=A,B. A null pairs array makes string.Join throw.
            return new SoldeZaStream(
                string.IsNullOrEmpty(JwtToken) ? $"{config.BaseWebSocketUrl}?pairs={string.Join(",", pairs)}" :
                $"{config.BaseWebSocketUrl}?token={DeviceId}:{JwtToken}&pairs={string.Join(",", pairs)}");
        }

        internal static void LogInput(string text)
        {
            DebugLog($"<---------- {text}");
        }
        
        internal static void LogOutput(string text)
        {
            DebugLog($"----------> {text}");
        }

        /// <summary>
        /// Because this is static, handlers attached to Log receive lines from every client,
        /// handler and stream.
        /// </summary>
        private static void DebugLog(string text)
        {
            Log?.Invoke(text);
        }
    }
}
