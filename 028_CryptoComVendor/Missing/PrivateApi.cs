using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;

namespace CryptoComVendor.Protocol.V2
{
    /// <summary>
    /// A market's signed REST calls (written from Connect's calls): the body carries the key, a nonce and an
    /// HMAC-SHA256 of method + nonce + params with the secret.
    /// </summary>
    internal class PrivateApi : PublicApi
    {
        private readonly string apiKey, secret;

        internal string ApiKey => apiKey;
        internal string Secret => secret;

        public PrivateApi(string apiKey, string secret, ClientSettings settings) : base(settings)
        {
            this.apiKey = apiKey;
            this.secret = secret;
        }

        public JObject Post(string method, JObject parameters, CancellationToken token)
        {
            long nonce = DateTime.UtcNow.ToUnixMilliseconds();
            string payload = method + nonce + parameters.ToString(Newtonsoft.Json.Formatting.None);
            using var hmac = new HMACSHA256(Encoding.UTF8.GetBytes(secret));
            string sig = Convert.ToHexString(hmac.ComputeHash(Encoding.UTF8.GetBytes(payload))).ToLowerInvariant();
            var body = new JObject { ["method"] = method, ["api_key"] = apiKey, ["nonce"] = nonce, ["params"] = parameters, ["sig"] = sig };
            var response = http.PostAsync(Settings.RestUrl.TrimEnd('/') + "/" + method,
                new StringContent(body.ToString(), Encoding.UTF8, "application/json"), token).Result;
            return JObject.Parse(response.Content.ReadAsStringAsync(token).Result);
        }
    }

    internal class SpotPrivateApi : PrivateApi
    {
        public SpotPrivateApi(string apiKey, string secret, ClientSettings settings) : base(apiKey, secret, settings) { }
    }

    internal class DerivativePrivateApi : PrivateApi
    {
        public DerivativePrivateApi(string apiKey, string secret, ClientSettings settings) : base(apiKey, secret, settings) { }
    }
}
