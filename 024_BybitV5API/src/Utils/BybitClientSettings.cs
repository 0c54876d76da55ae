namespace BybitV5API.Utils
{
    /// <summary>
    /// Client settings built from the vendor's connection choices. The environment picks the hosts:
    /// demo trading (isDemo) uses the exchange's demo REST and private hosts with the main public
    /// streams, the "demo account" choice (isRealAccount) uses the testnet hosts, and everything else
    /// the main hosts. Every address stays settable, so a caller can point the client elsewhere.
    /// </summary>
    public class BybitClientSettings : IBybitClientSettings
    {
        private const string MAIN_REST_HOST = "api.bybit.com";
        private const string MAIN_WSS_HOST = "stream.bybit.com";
        private const string TESTNET_REST_HOST = "api-testnet.bybit.com";
        private const string TESTNET_WSS_HOST = "stream-testnet.bybit.com";
        private const string DEMO_REST_HOST = "api-demo.bybit.com";
        private const string DEMO_WSS_HOST = "stream-demo.bybit.com";

        public BybitClientSettings(string category, string environmentSpotType, string accountspotTypeEnvironment,
            string accountspotTypeCategory, bool isDemo, bool isRealAccount, string interval)
        {
            Category = category;
            EnvironmentSpotType = environmentSpotType;
            AccountSpotTypeEnvironment = accountspotTypeEnvironment;
            AccountSpotTypeCategory = accountspotTypeCategory;
            IsDemo = isDemo;
            IsRealAccount = isRealAccount;
            Interval = interval;

            string restHost, publicWssHost, privateWssHost;

            if (isDemo)
            {
                restHost = DEMO_REST_HOST;
                publicWssHost = MAIN_WSS_HOST;
                privateWssHost = DEMO_WSS_HOST;
            }
            else if (isRealAccount)
            {
                restHost = TESTNET_REST_HOST;
                publicWssHost = TESTNET_WSS_HOST;
                privateWssHost = TESTNET_WSS_HOST;
            }
            else
            {
                restHost = MAIN_REST_HOST;
                publicWssHost = MAIN_WSS_HOST;
                privateWssHost = MAIN_WSS_HOST;
            }

            Rest = "https://" + restHost;
            ServerTimeRest = Rest;
            SpotWss = $"wss://{publicWssHost}/v5/public/spot";
            PerpetualWss = $"wss://{publicWssHost}/v5/public/linear";
            InverseWss = $"wss://{publicWssHost}/v5/public/inverse";
            OptionsWss = $"wss://{publicWssHost}/v5/public/option";
            PrivateWss = $"wss://{privateWssHost}/v5/private";
            TradingWss = $"wss://{privateWssHost}/v5/trade";
        }

        /// <summary>
        /// The vendor's margin/deposit choice (category setting).
        /// </summary>
        public string Category { get; }

        public string EnvironmentSpotType { get; }

        public string AccountSpotTypeEnvironment { get; }

        public string AccountSpotTypeCategory { get; }

        public bool IsRealAccount { get; }

        public string Interval { get; }

        public string Rest { get; set; }

        public string ServerTimeRest { get; set; }

        public string SpotWss { get; set; }

        public string PerpetualWss { get; set; }

        public string InverseWss { get; set; }

        public string OptionsWss { get; set; }

        public string PrivateWss { get; set; }

        public string TradingWss { get; set; }

        public bool UseSpot { get; set; }

        public bool UseInverse { get; set; }

        public bool UseLinear { get; set; }

        public bool UseOptions { get; set; }

        public bool LoadOpenInterest { get; set; }

        public bool IsTestnet => IsRealAccount;

        public bool IsDemo { get; }

        public string ApiKey { get; set; }

        public string SecretKey { get; set; }

        public string SiteId { get; set; }
    }
}
