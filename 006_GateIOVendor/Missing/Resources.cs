namespace GateIOVendor
{
    /// <summary>
    /// The part's resource texts (setting keys, labels, messages, connection names). Their table is not in the
    /// repository: each constant is a marker made from its own name, so keys still match between writer and reader.
    /// </summary>
    internal static class Resources
    {
        internal const string APIKey = "{APIKey}";
        internal const string APIKeyNullEmpty = "{APIKeyNullEmpty}";
        internal const string APISecretKey = "{APISecretKey}";
        internal const string APISecretKeyNullEmpty = "{APISecretKeyNullEmpty}";
        internal const string API_KEY = "{API_KEY}";
        internal const string API_SECRET_KEY = "{API_SECRET_KEY}";
        internal const string APIkeys = "{APIkeys}";
        internal const string Autodetect = "{Autodetect}";
        internal const string BaseUrl = "{BaseUrl}";
        internal const string CONNECTION_MODE = "{CONNECTION_MODE}";
        internal const string Common = "{Common}";
        internal const string ConnectionFailedConnectionMode = "{ConnectionFailedConnectionMode}";
        internal const string ConnectionFailedNetwork = "{ConnectionFailedNetwork}";
        internal const string ConnectionFailedSettings = "{ConnectionFailedSettings}";
        internal const string ConnectionFailedUseBTCFutures = "{ConnectionFailedUseBTCFutures}";
        internal const string ConnectionFailedUseSpot = "{ConnectionFailedUseSpot}";
        internal const string ConnectionFailedUseUSDTFutures = "{ConnectionFailedUseUSDTFutures}";
        internal const string Demo = "{Demo}";
        internal const string DemoTestnet = "{DemoTestnet}";
        internal const string Mainnet = "{Mainnet}";
        internal const string Market = "{Market}";
        internal const string OnlyRealPrices = "{OnlyRealPrices}";
        internal const string PASS_PHRASE = "{PASS_PHRASE}";
        internal const string PassPhrase = "{PassPhrase}";
        internal const string PassPhraseNullEmpty = "{PassPhraseNullEmpty}";
        internal const string Products = "{Products}";
        internal const string Real = "{Real}";
        internal const string Spot = "{Spot}";
        internal const string Spot_conn = "{Spot_conn}";
        internal const string Testnet = "{Testnet}";
        internal const string USE_BTC_Futures = "{USE_BTC_Futures}";
        internal const string USE_SPOT = "{USE_SPOT}";
        internal const string USE_USDT_Futures = "{USE_USDT_Futures}";
        internal const string UseSpot = "{UseSpot}";
        internal const string Use_BTC_Futures = "{Use_BTC_Futures}";
        internal const string Use_USDT_Futures = "{Use_USDT_Futures}";
        internal const string VendorName = "{VendorName}";
        internal const string WebLink_Text = "{WebLink_Text}";
        internal const string WebLink_URL = "{WebLink_URL}";
    }
}
