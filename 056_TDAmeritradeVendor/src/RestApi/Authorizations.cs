/*
 * Holds an account's permission flags as booleans plus one string, each bound to its JSON key by
 * JsonPropertyName, and is reached through Account.authorizations. A bool defaults to false, so a
 * flag missing from the JSON reads the same as one sent as false. Callers cannot tell those two
 * cases apart from this object.
 */
namespace TDAmeritradeVendor.RestApi
{
    public class Authorizations
    {
        /// <summary>
        /// With default options, a quoted value such as "true" for any of these bool keys throws
        /// JsonException rather than being converted.
        /// </summary>
        private bool _apex;
        private bool _levelTwoQuotes;
        private bool _stockTrading;
        private bool _marginTrading;
        private bool _streamingNews;
        /// <summary>
        /// This is the only string field here. It stays null when absent, unlike the bools, and its
        /// text is kept as sent without being parsed into a number or enum.
        /// </summary>
        private string _optionTradingLevel;
        private bool _streamerAccess;
        private bool _advancedMargin;
        private bool _scottradeAccount;
        [System.Text.Json.Serialization.JsonPropertyName("apex")]
        public bool apex
        {
            get => _apex;
            set => _apex = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("levelTwoQuotes")]
        public bool levelTwoQuotes
        {
            get => _levelTwoQuotes;
            set => _levelTwoQuotes = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("stockTrading")]
        public bool stockTrading
        {
            get => _stockTrading;
            set => _stockTrading = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("marginTrading")]
        public bool marginTrading
        {
            get => _marginTrading;
            set => _marginTrading = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("streamingNews")]
        public bool streamingNews
        {
            get => _streamingNews;
            set => _streamingNews = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("optionTradingLevel")]
        public string optionTradingLevel
        {
            get => _optionTradingLevel;
            set => _optionTradingLevel = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("streamerAccess")]
        public bool streamerAccess
        {
            get => _streamerAccess;
            set => _streamerAccess = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("advancedMargin")]
        public bool advancedMargin
        {
            get => _advancedMargin;
            set => _advancedMargin = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("scottradeAccount")]
        public bool scottradeAccount
        {
            get => _scottradeAccount;
            set => _scottradeAccount = value;
        }
    }

}
