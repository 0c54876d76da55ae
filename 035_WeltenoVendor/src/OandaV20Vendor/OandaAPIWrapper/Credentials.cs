/*
 * Builds the connection settings for one Oanda environment from an environment choice and an
 * access token. The streaming and REST addresses are read from the static fields at construction
 * time, so a change to those fields affects only instances created afterwards.
 */
using System;

namespace OandaV20Vendor.OandaAPIWrapper
{
    internal sealed class Credentials
    {
        public readonly string StreamingUri;
        public readonly string RestUri;
        public readonly string PingHost;
        public readonly string AccessToken;

        // The environments' addresses; a setting may point them elsewhere (the tests: a local server).
        internal static string PracticeStreamingUri = "https://stream-fxpractice.oanda.com";
        internal static string PracticeRestUri = "https://api-fxpractice.oanda.com";
        internal static string TradeStreamingUri = "https://stream-fxtrade.oanda.com";
        internal static string TradeRestUri = "https://api-fxtrade.oanda.com";

        /// <summary>
        /// Only Practice and Trade are accepted; any other value throws, so every instance that
        /// gets built has all three addresses set. The token is stored as given, without any check.
        /// </summary>
        public Credentials(EEnvironment environment, string accessToken)
        {
            this.AccessToken = accessToken;
            switch (environment)
            {
                case EEnvironment.Practice:
                    this.StreamingUri = PracticeStreamingUri;
                    this.RestUri = PracticeRestUri;
                    // The ping host is a fixed host name with no scheme and is not derived from
                    // PracticeRestUri, so redirecting the static addresses leaves it unchanged.
                    this.PingHost = "api-fxpractice.oanda.com";
                    break;
                case EEnvironment.Trade:
                    this.StreamingUri = TradeStreamingUri;
                    this.RestUri = TradeRestUri;
                    this.PingHost = "api-fxtrade.oanda.com";
                    break;
                default:
                    throw new Exception($"Unknown environment type {environment}");
            }
        }
    }
}
