/*
 * Holds a symbol and its optional index price, bound by Newtonsoft.Json from the symbol and
 * indexPrice fields; an absent indexPrice stays null.
 */
namespace 냬
{
    using Newtonsoft.Json;

    internal class IndexPriceData
    {
        private string symbol;
        private double? indexPrice;

        [JsonProperty("symbol")]
        public string Symbol
        {
            get { return symbol; }
            set { symbol = value; }
        }

        [JsonProperty("indexPrice")]
        public double? IndexPrice
        {
            get { return indexPrice; }
            set { indexPrice = value; }
        }
    }
}
