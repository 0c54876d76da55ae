/*
 * Wraps one string read from the JSON key "key". Streamersubscriptionkeys holds an array of these.
 */
namespace TDAmeritradeVendor.RestApi
{
    public class Key
    {
        private string _key;
        [System.Text.Json.Serialization.JsonPropertyName("key")]
        public string key
        {
            get => _key;
            set => _key = value;
        }
    }
}
