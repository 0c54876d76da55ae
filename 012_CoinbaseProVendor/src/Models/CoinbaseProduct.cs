/*
 * Product listing entry that Newtonsoft maps from the keys named in its JsonProperty attributes.
 */
using Newtonsoft.Json;

namespace CoinbaseProVendor.Models
{
    class CoinbaseProduct
    {
        [JsonProperty("id")]
        public string Id
        {
            get
            {
                return id;
            }
            set
            {
                id = value;
            }
        }
        private string id;

        [JsonProperty("name")]
        public string Name
        {
            get
            {
                return name;
            }
            set
            {
                name = value;
            }
        }
        private string name;

        [JsonProperty("min_size")]
        public double MinSize
        {
            get
            {
                return minSize;
            }
            set
            {
                minSize = value;
            }
        }
        private double minSize;

        /// <summary>
        /// The attribute, not the property name, drives mapping, so MaxPrecition still reads
        /// max_precision. Renaming the property leaves JSON binding unchanged, but every caller
        /// that uses the name must change.
        /// </summary>
        [JsonProperty("max_precision")]
        public double MaxPrecition
        {
            get
            {
                return maxPrecision;
            }
            set
            {
                maxPrecision = value;
            }
        }
        private double maxPrecision;
    }
}
