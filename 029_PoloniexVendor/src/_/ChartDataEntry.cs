/*
 * Models one open, high, low, close entry of chart data, each property filled from its same-named
 * JSON key. The date is converted from Unix seconds to a UTC DateTime by UnixTimestampConverter.
 * Prices and volumes are kept exactly as parsed, with no check that Low and High bound Open and
 * Close.
 */
using Newtonsoft.Json;
using PoloniexVendor.PoloniexAPI.Models;
using System;

namespace 낷
{
    class ChartDataEntry
    {
        private DateTime date;
        private double high;
        private double low;
        private double open;
        private double close;
        private double volume;
        private double quoteVolume;
        private double weightedAverage;

        [JsonProperty(PropertyName = "date")]
        [JsonConverter(typeof(UnixTimestampConverter))]
        public DateTime Date
        {
            get { return date; }
            set { date = value; }
        }

        [JsonProperty(PropertyName = "high")]
        public double High
        {
            get { return high; }
            set { high = value; }
        }

        [JsonProperty(PropertyName = "low")]
        public double Low
        {
            get { return low; }
            set { low = value; }
        }

        [JsonProperty(PropertyName = "open")]
        public double Open
        {
            get { return open; }
            set { open = value; }
        }

        [JsonProperty(PropertyName = "close")]
        public double Close
        {
            get { return close; }
            set { close = value; }
        }

        [JsonProperty(PropertyName = "volume")]
        public double Volume
        {
            get { return volume; }
            set { volume = value; }
        }
        
        [JsonProperty(PropertyName = "quoteVolume")]
        public double QuoteVolume
        {
            get { return quoteVolume; }
            set { quoteVolume = value; }
        }

        /// <summary>
        /// WeightedAverage is taken as sent and is not computed from the price or volume fields.
        /// Volume and QuoteVolume are likewise two independent values.
        /// </summary>
        [JsonProperty(PropertyName = "weightedAverage")]
        public double WeightedAverage
        {
            get { return weightedAverage; }
            set { weightedAverage = value; }
        }
    }
}
