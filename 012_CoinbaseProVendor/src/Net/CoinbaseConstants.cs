/*
 * Collects the names and fixed values shared across the vendor: display name, setting group and
 * auth field names, size limits, wait timeouts, HTTP status codes and service addresses.
 */
using System.Net.NetworkInformation;
using System.Reflection.Metadata;

namespace CoinbaseProVendor.Net
{
    internal class CoinbaseConstants
    {
        public const string Name = "Coinbase Pro";
        public const string SettingGroupInfo = "Info";
        public const string SettingGroupTrading = "Trading";
        public const string AuthApiKey = "apiKey";
        public const string AuthSecretKey = "secretKey";

        public const int MaxWebsocketMessageSize = 300;
        public const int MaxTextMessageBufferSize = 100;
        /// <summary>
        /// Equals the int.MaxValue sentinel that Coinbase.GetTrades treats as an unset cursor.
        /// </summary>
        public const long InfinityValue = int.MaxValue;

        /// <summary>
        /// Thirty seconds; Coinbase.WaitConnection uses it as the upper bound on waiting for the
        /// socket to open.
        /// </summary>
        public const int WaitingOperationTimeoutMs = 30000;
        public const int WaitingForReadyOperationSleepTimeoutMs = 2000;
        public const int WaitingAfterRequestMs = 1000;

        /// <summary>
        /// 429 — too many requests. 
        /// </summary>
        public const int RateLimitCode = 429;
        public const int SuccessCode = 200;

        public const string BaseUrl = "https://api.pro.coinbase.com";
        public const string FeedUrl = "api.pro.coinbase.com";
    }
}
