/*
 * Holds one instrument record read from JSON with System.Text.Json. Each public property binds to
 * the exact key named in its JsonPropertyName attribute, and the same serializer pass fills the
 * nested fundamental object as a Fundamental instance. Every property only stores or returns its
 * private field, so nothing is validated or derived here.
 */
using System.Text.Json.Serialization;

namespace TDAmeritradeVendor.RestApi
{
    public class AmeritradeInstrument
    {
        private string _cusip;

        private string _symbol;

        private string _description;

        private string _exchange;

        private string _assetType;

        /// <summary>
        /// Stays null when the payload has no fundamental key or sends null for it, so callers
        /// reading fundamental values need a null check first.
        /// </summary>
        private Fundamental _fundamental;

        /// <summary>
        /// Keys match case-sensitively under default serializer options, so a payload key that
        /// differs in case leaves this string null.
        /// </summary>
        [JsonPropertyName("cusip")]
        public string cusip
        {
            get
            {
                return _cusip;
            }
            set
            {
                _cusip = value;
            }
        }

        [JsonPropertyName("symbol")]
        public string symbol
        {
            get
            {
                return _symbol;
            }
            set
            {
                _symbol = value;
            }
        }

        [JsonPropertyName("description")]
        public string description
        {
            get
            {
                return _description;
            }
            set
            {
                _description = value;
            }
        }

        [JsonPropertyName("exchange")]
        public string exchange
        {
            get
            {
                return _exchange;
            }
            set
            {
                _exchange = value;
            }
        }

        [JsonPropertyName("assetType")]
        public string assetType
        {
            get
            {
                return _assetType;
            }
            set
            {
                _assetType = value;
            }
        }

        [JsonPropertyName("fundamental")]
        public Fundamental fundamental
        {
            get
            {
                return _fundamental;
            }
            set
            {
                _fundamental = value;
            }
        }
    }
}
