/*
 * Holds the connection details for a streamer, read from JSON. Each of its eight fields is a
 * string bound to its key by JsonPropertyName, with no parsing or checks, so the URLs stay as
 * unchecked text. Callers must parse and validate what they use, and any absent key leaves its
 * field null.
 */
namespace TDAmeritradeVendor.RestApi
{
    public class Streamerinfo
    {
        private string _streamerBinaryUrl;
        private string _streamerSocketUrl;
        /// <summary>
        /// This stays null when the key is absent, so code that builds a connection from it must
        /// check for null before use.
        /// </summary>
        private string _token;
        /// <summary>
        /// The timestamp is kept as text and not turned into a date. With default options, a bare
        /// JSON number here throws JsonException, because the target is a string.
        /// </summary>
        private string _tokenTimestamp;
        private string _userGroup;
        private string _accessLevel;
        private string _acl;
        private string _appId;
        [System.Text.Json.Serialization.JsonPropertyName("streamerBinaryUrl")]
        public string streamerBinaryUrl
        {
            get => _streamerBinaryUrl;
            set => _streamerBinaryUrl = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("streamerSocketUrl")]
        public string streamerSocketUrl
        {
            get => _streamerSocketUrl;
            set => _streamerSocketUrl = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("token")]
        public string token
        {
            get => _token;
            set => _token = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("tokenTimestamp")]
        public string tokenTimestamp
        {
            get => _tokenTimestamp;
            set => _tokenTimestamp = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("userGroup")]
        public string userGroup
        {
            get => _userGroup;
            set => _userGroup = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("accessLevel")]
        public string accessLevel
        {
            get => _accessLevel;
            set => _accessLevel = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("acl")]
        public string acl
        {
            get => _acl;
            set => _acl = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("appId")]
        public string appId
        {
            get => _appId;
            set => _appId = value;
        }
    }

}
