/*
 * Holds seven per-venue booleans, each bound to its JSON key by JsonPropertyName through a plain
 * get/set over a private field. Nothing in the class checks or combines the flags. A key missing
 * from the JSON leaves its flag false, which reads the same as an explicit false.
 */
namespace TDAmeritradeVendor.RestApi
{
    public class Quotes
    {
        /// <summary>
        /// With default options, each flag accepts only a JSON true or false. A quoted "true", a
        /// number or null under any of these keys throws JsonException.
        /// </summary>
        private bool _isNyseDelayed;
        private bool _isNasdaqDelayed;
        private bool _isOpraDelayed;
        private bool _isAmexDelayed;
        private bool _isCmeDelayed;
        private bool _isIceDelayed;
        private bool _isForexDelayed;
        [System.Text.Json.Serialization.JsonPropertyName("isNyseDelayed")]
        public bool isNyseDelayed
        {
            get => _isNyseDelayed;
            set => _isNyseDelayed = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("isNasdaqDelayed")]
        public bool isNasdaqDelayed
        {
            get => _isNasdaqDelayed;
            set => _isNasdaqDelayed = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("isOpraDelayed")]
        public bool isOpraDelayed
        {
            get => _isOpraDelayed;
            set => _isOpraDelayed = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("isAmexDelayed")]
        public bool isAmexDelayed
        {
            get => _isAmexDelayed;
            set => _isAmexDelayed = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("isCmeDelayed")]
        public bool isCmeDelayed
        {
            get => _isCmeDelayed;
            set => _isCmeDelayed = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("isIceDelayed")]
        public bool isIceDelayed
        {
            get => _isIceDelayed;
            set => _isIceDelayed = value;
        }
        [System.Text.Json.Serialization.JsonPropertyName("isForexDelayed")]
        public bool isForexDelayed
        {
            get => _isForexDelayed;
            set => _isForexDelayed = value;
        }
    }

}
