/*
 * Holds the vendor's fixed strings (hosts, REST and websocket endpoints, credential and setting
 * keys, settings group and title labels) and four factory methods that build stream descriptors
 * for spot, futures, coin swaps and USDT swaps. Each factory forms its topics from a shared topic
 * prefix, the symbol and a suffix chosen for that stream kind. It appends a kind-specific path
 * suffix to the given base url and passes the two optional values through unchanged. The factories
 * keep no state, so they can be called in any order.
 */
using System.Net.Http;
using System.Net.WebSockets;
using HuobiGlobalVendor.SignGeneration;
using Newtonsoft.Json.Linq;
using StreamConnectionManager;
using TradingPlatform.BusinessLayer;

namespace HuobiGlobalVendor
{
    using System.Diagnostics.CodeAnalysis;
    using System.IO.Compression;
    using System.Net.Http;
    using System.Net.NetworkInformation;
    using System.Net.WebSockets;
    using System.Runtime.CompilerServices;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using HuobiGlobalVendor.SignGeneration;
    using TradingPlatform.BusinessLayer;

    internal class HuobiGlobalConsts
    {
        internal const string VendorName = "Huobi Global";
        /// <summary>
        /// SpotHost and DerivativeHost hold the same values as SpotHostDefault and
        /// DerivativeHostDefault, but they are separate constants, and the spot URLs below are
        /// built from SpotHost and SpotHostAws only.
        /// </summary>
        internal const string SpotHost = "api.huobi.pro";
        internal const string DerivativesHost = "api.hbdm.com";
        /// <summary>
        /// Interpolated constants are composed at compile time, so every part must stay a const
        /// string. AwsRestUrl can use SpotHostAws, which is declared further down, because const
        /// resolution does not depend on declaration order.
        /// </summary>
        internal const string SpotRestUrl = $"https://{SpotHost}";
        internal const string AwsRestUrl = $"https://{SpotHostAws}";
        /// <summary>
        /// Both websocket URLs add the same /ws/v2 path to their host, so switching between the
        /// default and AWS endpoints changes only the host part.
        /// </summary>
        internal const string SpotWebsocketUrl = $@"wss://{SpotHost}/ws/v2";
        internal const string AwsWebsocketUrl = $@"wss://{SpotHostAws}/ws/v2";

        // INFO: Credentials.
        internal const string ApiKey = "apiKey";
        internal const string SecretKey = "secretKey";

        // INFO: Settings.
        internal const string ConnectSpot = nameof(ConnectSpot);
        internal const string ConnectFutures = nameof(ConnectFutures);
        internal const string ConnectCoinSwaps = nameof(ConnectCoinSwaps);
        internal const string ConnectUsdtSwaps = nameof(ConnectUsdtSwaps);
        internal const string SpotAccountName = nameof(SpotAccountName);
        internal const string DerivativeAccountName = nameof(DerivativeAccountName);
        internal const string SpotWebsocketHost = nameof(SpotWebsocketHost);
        internal const string DerivativeWebsocketHost = nameof(DerivativeWebsocketHost);

        // INFO: Other.
        internal const string DefaultValue = "1";

        // INFO: Meta information.
        internal const string GeneralGroup = "#10.General";

        internal const string TradingInfoGroup = "#20.Trading info";

        internal const string AccountActivityGroup = "#40.Account activity";

        // INFO: Title.
        internal const string InfoTitle = "Info";

        internal const string TradingTitle = "Trading";

        internal const string DefaultAccountId = "AA80c42baf";

        // INFO: Title.
        internal const string DerivativeAccountTitle = "Derivative account";

        // INFO: Title.
        internal const string DerivativeAccountDescription = "Derivative account";

        /// <summary>
        /// Of these alternative hosts, only SpotHostAws is referenced by the URL constants above.
        /// </summary>
        internal const string SpotHostDefault = "api.huobi.pro";

        internal const string SpotHostAws = "api-aws.huobi.pro";

        internal const string DerivativeHostDefault = "api.hbdm.com";

        internal const string DerivativeHostGateway = "api.btcgateway.pro";

        internal const string DerivativeHostVn = "api.hbdm.vn";

        internal const string SpotAccountTitle = "Spot account";

        internal const string SpotAccountDescription = "Spot account";

        /// <summary>
        /// Unlike the nameof keys above, these are plain literals in camel case, so renaming the
        /// constant leaves the key unchanged.
        /// </summary>
        internal const string LoadUserTrades = "loadUserTrades";
        internal const string LoadUserOrders = "loadUserOrders";

        /// <summary>
        /// Builds two topics, prefix + symbol + suffix A and prefix + symbol + suffix B, and sets
        /// the stream url to url followed by the spot path suffix. A null symbol is treated as
        /// empty by string concatenation, so the topic collapses to prefix + suffix. Null options
        /// are forwarded as they are.
        /// </summary>
        internal static Streams.SpotStreamInfo CreateSpotStream(string url, string symbol, string firstOption = null, string secondOption = null)
        {
            string name = ProtectedStrings.SpotStreamName();

            var stream = new Streams.SpotStreamInfo(
                                name,
                                ProtectedStrings.TopicPrefix() + symbol + ProtectedStrings.TopicSuffixA(),
                                ProtectedStrings.TopicPrefix() + symbol + ProtectedStrings.TopicSuffixB(),
                                url + ProtectedStrings.SpotPathSuffix(),
                                firstOption,
                                secondOption);
            return stream;
        }

        /// <summary>
        /// Builds four topics from suffixes A, C, D and E. The first topic uses the same suffix A
        /// as the spot stream's first topic, so for the same symbol the two topic strings are
        /// identical. The url gets the futures path suffix.
        /// </summary>
        internal static Streams.DerivativeStreamInfo CreateFuturesStream(string url, string symbol, string firstOption = null, string secondOption = null)
        {
            // All three derivative factories use the same stream name and differ only in their
            // topic suffixes and path suffix.
            string name = ProtectedStrings.DerivativeStreamName();

            var stream = new Streams.DerivativeStreamInfo(
                                name,
                                ProtectedStrings.TopicPrefix() + symbol + ProtectedStrings.TopicSuffixA(),
                                ProtectedStrings.TopicPrefix() + symbol + ProtectedStrings.TopicSuffixC(),
                                ProtectedStrings.TopicPrefix() + symbol + ProtectedStrings.TopicSuffixD(),
                                ProtectedStrings.TopicPrefix() + symbol + ProtectedStrings.TopicSuffixE(),
                                url + ProtectedStrings.FuturesPathSuffix(),
                                firstOption,
                                secondOption);
            return stream;
        }

        /// <summary>
        /// Coin swaps use their own suffixes F and G for the first two topics, but share D and E
        /// with the futures and USDT swap streams.
        /// </summary>
        internal static Streams.DerivativeStreamInfo CreateCoinSwapsStream(string url, string symbol, string firstOption = null, string secondOption = null)
        {
            string name = ProtectedStrings.DerivativeStreamName();

            var stream = new Streams.DerivativeStreamInfo(
                                name,
                                ProtectedStrings.TopicPrefix() + symbol + ProtectedStrings.TopicSuffixF(),
                                ProtectedStrings.TopicPrefix() + symbol + ProtectedStrings.TopicSuffixG(),
                                ProtectedStrings.TopicPrefix() + symbol + ProtectedStrings.TopicSuffixD(),
                                ProtectedStrings.TopicPrefix() + symbol + ProtectedStrings.TopicSuffixE(),
                                url + ProtectedStrings.CoinSwapsPathSuffix(),
                                firstOption,
                                secondOption);
            return stream;
        }

        internal static Streams.DerivativeStreamInfo CreateUsdtSwapsStream(string url, string symbol, string firstOption = null, string secondOption = null)
        {
            string name = ProtectedStrings.DerivativeStreamName();

            var stream = new Streams.DerivativeStreamInfo(
                                name,
                                ProtectedStrings.TopicPrefix() + symbol + ProtectedStrings.TopicSuffixH(),
                                ProtectedStrings.TopicPrefix() + symbol + ProtectedStrings.TopicSuffixI(),
                                ProtectedStrings.TopicPrefix() + symbol + ProtectedStrings.TopicSuffixD(),
                                ProtectedStrings.TopicPrefix() + symbol + ProtectedStrings.TopicSuffixE(),
                                url + ProtectedStrings.UsdtSwapsPathSuffix(),
                                firstOption,
                                secondOption);
            return stream;
        }
    }
}
