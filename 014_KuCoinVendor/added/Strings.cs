namespace KuCoinVendor
{
    /// <summary>
    /// The part's hidden string table (absent from the first commit). Its texts are not in the repository, so each
    /// member returns a marker made from its own name. Spot and Derivatives are constants: Connect switches on them.
    /// </summary>
    internal static class Strings
    {
        public const string Spot = "{Spot}";
        public const string Derivatives = "{Derivatives}";
        public static string VendorName => "{VendorName}";
        public static string DefaultDescription => "{DefaultDescription}";
        public static string InfoLinkText => "{InfoLinkText}";
        public static string InfoLinkUrl => "{InfoLinkUrl}";
        public static string SpotUrl => "{SpotUrl}";
        public static string MarginUrl => "{MarginUrl}";
        public static string FutUrl => "{FutUrl}";
        public static string Credentials => "{Credentials}";
        public static string TradingData => "{TradingData}";
        public static string ApiKey => "{ApiKey}";
        public static string Secret => "{Secret}";
        public static string Passphrase => "{Passphrase}";
        public static string Char => "{Char}";
        public static string UseRealtimeData => "{UseRealtimeData}";
        public static string MarginTradingData => "{MarginTradingData}";
        public static string FutureDerivatives => "{FutureDerivatives}";
        public static string PnLSource => "{PnLSource}";
        public static string NoInternet => "{NoInternet}";
        public static string WrongConnectionType => "{WrongConnectionType}";
        public static string WrongTradingDataTypeCombination => "{WrongTradingDataTypeCombination}";
        public static string KuCoinTitle => "{KuCoinTitle}";
        public static string EmptyApi => "{EmptyApi}";
        public static string EmptySecret => "{EmptySecret}";
        public static string EmptyPassphrase => "{EmptyPassphrase}";
        public static string ProductionSpotRestUrl => "{ProductionSpotRestUrl}";
        public static string ProductionDerivativeRestUrl => "{ProductionDerivativeRestUrl}";

        /// <summary>Hidden protocol names read by the API models.</summary>
        internal static class StringTable
        {
            public static string WebSocketProtocol() => "{WebSocketProtocol}";
            public static string SubscribeType() => "{SubscribeType}";
            public static string UnsubscribeType() => "{UnsubscribeType}";
            public static string TopicSeparator() => "{TopicSeparator}";
            public static string SymbolSeparator() => "{SymbolSeparator}";
        }
    }
}
