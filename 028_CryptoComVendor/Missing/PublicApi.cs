using System.Net.Http;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;

namespace CryptoComVendor.Protocol.V2
{
    /// <summary>
    /// A market's public REST calls (written from Connect's calls): instruments and candles as JSON under "data".
    /// </summary>
    internal class PublicApi
    {
        protected readonly HttpClient http = new HttpClient();
        public ClientSettings Settings { get; }

        public PublicApi(ClientSettings settings) => Settings = settings;

        public JArray GetInstruments(CancellationToken token) => Get("instruments", token);

        public JArray GetCandles(string instrument, string period, DateTime from, DateTime to, CancellationToken token) =>
            Get($"candles?instrument={instrument}&period={period}&from={from.ToUnixMilliseconds()}&to={to.ToUnixMilliseconds()}", token);

        public JArray GetCandles(string instrument, string period, long count, DateTime to, CancellationToken token) =>
            Get($"candles?instrument={instrument}&period={period}&count={count}&to={to.ToUnixMilliseconds()}", token);

        public JArray GetTickers(string instrument, CancellationToken token) => Get($"tickers?instrument_name={instrument}", token);

        protected JArray Get(string path, CancellationToken token)
        {
            string text = http.GetStringAsync(Settings.RestUrl.TrimEnd('/') + "/" + path, token).Result;
            return JObject.Parse(text)["data"] as JArray ?? new JArray();
        }
    }

    internal class SpotPublicApi : PublicApi
    {
        public SpotPublicApi(ClientSettings settings) : base(settings) { }
    }

    internal class DerivativePublicApi : PublicApi
    {
        public DerivativePublicApi(ClientSettings settings) : base(settings) { }
    }
}
