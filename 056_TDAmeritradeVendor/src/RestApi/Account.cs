/*
 * Holds one account record read from JSON by System.Text.Json, with each property tied to its
 * exact JSON key through JsonPropertyName. Two of its members, preferences and authorizations,
 * hold nested types from this namespace, so one Deserialize call fills the whole tree. Each
 * property is a plain get/set over a private backing field with no checks. Any key missing from
 * the JSON leaves its field null, because every field here is a string or a class reference.
 */
namespace TDAmeritradeVendor.RestApi
{
    public class Account
    {
        private string _accountId;
        private string _description;
        private string _displayName;
        private string _accountCdDomainId;
        private string _company;
        private string _segment;
        /// <summary>
        /// This field is typed as a string. With default options, a JSON object or array under
        /// "surrogateIds" makes deserialization throw JsonException instead of being stored.
        /// </summary>
        private string _surrogateIds;
        /// <summary>
        /// This is null when "preferences" is absent or sent as JSON null, so code that reads
        /// through it must check for null first.
        /// </summary>
        private Preferences _preferences;
        /// <summary>
        /// This is separate from Streamerinfo.acl; each is filled only from the JSON object it
        /// belongs to.
        /// </summary>
        private string _acl;
        /// <summary>
        /// This is null when "authorizations" is absent or null, the same as preferences.
        /// </summary>
        private Authorizations _authorizations;
        [System.Text.Json.Serialization.JsonPropertyName("accountId")]
        public string accountId
        {
            get => _accountId;
            set => _accountId = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("description")]
        public string description
        {
            get => _description;
            set => _description = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("displayName")]
        public string displayName
        {
            get => _displayName;
            set => _displayName = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("accountCdDomainId")]
        public string accountCdDomainId
        {
            get => _accountCdDomainId;
            set => _accountCdDomainId = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("company")]
        public string company
        {
            get => _company;
            set => _company = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("segment")]
        public string segment
        {
            get => _segment;
            set => _segment = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("surrogateIds")]
        public string surrogateIds
        {
            get => _surrogateIds;
            set => _surrogateIds = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("preferences")]
        public Preferences preferences
        {
            get => _preferences;
            set => _preferences = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("acl")]
        public string acl
        {
            get => _acl;
            set => _acl = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("authorizations")]
        public Authorizations authorizations
        {
            get => _authorizations;
            set => _authorizations = value;
        }
    }

}
