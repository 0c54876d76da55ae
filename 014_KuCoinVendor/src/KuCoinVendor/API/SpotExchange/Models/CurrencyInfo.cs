/*
 * Deserialization model for a currency's metadata: code, short and full names, precision and
 * confirms count, each read from the JSON property named in its attribute.
 */
namespace KuCoinVendor.API.SpotExchange.Models
{
    using Newtonsoft.Json;

    class CurrencyInfo
    {
        /// <summary>
        /// Id has no backing field or JSON mapping of its own. It reads Currency, so it changes
        /// with Currency and is null until Currency is set.
        /// </summary>
        public string Id => Currency;

        string currency;

        [JsonProperty("currency")]
        public string Currency
        {
            get { return currency; }
            set { currency = value; }
        }

        string name;

        [JsonProperty("name")]
        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        string fullName;

        [JsonProperty("fullName")]
        public string FullName
        {
            get { return fullName; }
            set { fullName = value; }
        }

        int precision;

        [JsonProperty("precision")]
        public int Precision
        {
            get { return precision; }
            set { precision = value; }
        }

        int confirms;

        [JsonProperty("confirms")]
        public int Confirms
        {
            get { return confirms; }
            set { confirms = value; }
        }
    }
}
