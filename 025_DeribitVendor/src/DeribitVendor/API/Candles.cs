/*
 * Holds a candle-history reply as parallel arrays: index i of Ticks, Open, High, Low, Close,
 * Volume and Cost describes one bar, and Status separates a usable reply from an empty one.
 */
namespace DeribitVendor.API
{
    internal class Candles
    {
        [Newtonsoft.Json.JsonProperty("status")]
        public string Status { get; set; }
        [Newtonsoft.Json.JsonProperty("volume")]
        public decimal[] Volume { get; set; }
        [Newtonsoft.Json.JsonProperty("cost")]
        public decimal[] Cost { get; set; }
        [Newtonsoft.Json.JsonProperty("ticks")]
        public long[] Ticks { get; set; }
        [Newtonsoft.Json.JsonProperty("open")]
        public decimal[] Open { get; set; }
        [Newtonsoft.Json.JsonProperty("high")]
        public decimal[] High { get; set; }
        [Newtonsoft.Json.JsonProperty("low")]
        public decimal[] Low { get; set; }
        [Newtonsoft.Json.JsonProperty("close")]
        public decimal[] Close { get; set; }
        /// <summary>
        /// Bars are counted from Volume alone, so Volume must be non-null before Count is read.
        /// </summary>
        public int Count => Volume.Length;
        public bool IsSuccess => Status == StringTable.StatusOk();
        public bool NoData => Status == StringTable.StatusNoData();
    }
}
