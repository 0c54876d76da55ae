/*
 * Wraps a Key array read from the JSON key "keys". It is null when that key is absent and an empty
 * array for [].
 */
namespace TDAmeritradeVendor.RestApi
{
    public class Streamersubscriptionkeys
    {
        private Key[] _keys;
        [System.Text.Json.Serialization.JsonPropertyName("keys")]
        public Key[] keys
        {
            get => _keys;
            set => _keys = value;
        }
    }
}
