/*
 * Holds account trading defaults as read from JSON, and is reached through Account.preferences.
 * Each property is bound to its JSON key by JsonPropertyName and stores whatever the parser gives,
 * with no range checks or enum mapping. Missing keys leave the bools false, the strings null and
 * the int 0. Because of those defaults, an absent value cannot be told apart from an explicit
 * false or 0. Only defaultEquityQuantity is numeric, so it is the one field where number parsing
 * rules apply.
 */
namespace TDAmeritradeVendor.RestApi
{
    public class Preferences
    {
        /// <summary>
        /// The three routing and trading flags read false when absent. That is the same as an
        /// explicit false.
        /// </summary>
        private bool _expressTrading;
        private bool _directOptionsRouting;
        private bool _directEquityRouting;
        /// <summary>
        /// The order default fields are plain strings with no mapping to enums. Any value passes
        /// through unchanged, including ones that callers do not recognise, so each consumer must
        /// match the text itself.
        /// </summary>
        private string _defaultEquityOrderLegInstruction;
        private string _defaultEquityOrderType;
        private string _defaultEquityOrderPriceLinkType;
        private string _defaultEquityOrderDuration;
        private string _defaultEquityOrderMarketSession;
        /// <summary>
        /// A JSON 100 is stored as 100, and an absent key gives 0. With default options, the quoted
        /// string "100", a fraction such as 1.5, or a number above 2147483647 each throw
        /// JsonException instead of being stored.
        /// </summary>
        private int _defaultEquityQuantity;
        /// <summary>
        /// The three tax lot methods are kept as raw text, like the order defaults. A JSON number
        /// under these keys throws with default options, because the target type is string.
        /// </summary>
        private string _mutualFundTaxLotMethod;
        private string _optionTaxLotMethod;
        private string _equityTaxLotMethod;
        private string _defaultAdvancedToolLaunch;
        /// <summary>
        /// This is kept as a string rather than a number or TimeSpan. Any caller that needs a
        /// duration must parse it itself, and null means the key was absent.
        /// </summary>
        private string _authTokenTimeout;
        [System.Text.Json.Serialization.JsonPropertyName("expressTrading")]
        public bool expressTrading
        {
            get => _expressTrading;
            set => _expressTrading = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("directOptionsRouting")]
        public bool directOptionsRouting
        {
            get => _directOptionsRouting;
            set => _directOptionsRouting = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("directEquityRouting")]
        public bool directEquityRouting
        {
            get => _directEquityRouting;
            set => _directEquityRouting = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("defaultEquityOrderLegInstruction")]
        public string defaultEquityOrderLegInstruction
        {
            get => _defaultEquityOrderLegInstruction;
            set => _defaultEquityOrderLegInstruction = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("defaultEquityOrderType")]
        public string defaultEquityOrderType
        {
            get => _defaultEquityOrderType;
            set => _defaultEquityOrderType = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("defaultEquityOrderPriceLinkType")]
        public string defaultEquityOrderPriceLinkType
        {
            get => _defaultEquityOrderPriceLinkType;
            set => _defaultEquityOrderPriceLinkType = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("defaultEquityOrderDuration")]
        public string defaultEquityOrderDuration
        {
            get => _defaultEquityOrderDuration;
            set => _defaultEquityOrderDuration = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("defaultEquityOrderMarketSession")]
        public string defaultEquityOrderMarketSession
        {
            get => _defaultEquityOrderMarketSession;
            set => _defaultEquityOrderMarketSession = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("defaultEquityQuantity")]
        public int defaultEquityQuantity
        {
            get => _defaultEquityQuantity;
            set => _defaultEquityQuantity = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("mutualFundTaxLotMethod")]
        public string mutualFundTaxLotMethod
        {
            get => _mutualFundTaxLotMethod;
            set => _mutualFundTaxLotMethod = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("optionTaxLotMethod")]
        public string optionTaxLotMethod
        {
            get => _optionTaxLotMethod;
            set => _optionTaxLotMethod = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("equityTaxLotMethod")]
        public string equityTaxLotMethod
        {
            get => _equityTaxLotMethod;
            set => _equityTaxLotMethod = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("defaultAdvancedToolLaunch")]
        public string defaultAdvancedToolLaunch
        {
            get => _defaultAdvancedToolLaunch;
            set => _defaultAdvancedToolLaunch = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("authTokenTimeout")]
        public string authTokenTimeout
        {
            get => _authTokenTimeout;
            set => _authTokenTimeout = value;
        }
    }

}
