using Newtonsoft.Json;

namespace WooXVendor.Models
{
    // Members the symbol subscription and the vendor read on the stream's models. The timestamps carry no JSON name
    // (as the models say, the caller fills them).
    internal partial class WooXQuote
    {
        internal long? Timestamp { get => this.timestamp; set => this.timestamp = value; }
    }

    internal partial class WooXPriceUpdate
    {
        internal long? Timestamp { get => this.timestamp; set => this.timestamp = value; }
    }

    internal partial class WooXTicker
    {
        internal long? timestamp;

        [JsonProperty("open")]
        public double? Open { get; set; }

        [JsonProperty("high")]
        public double? High { get; set; }

        [JsonProperty("low")]
        public double? Low { get; set; }

        [JsonProperty("close")]
        public double? Close { get; set; }

        [JsonProperty("volume")]
        public double? Volume { get; set; }

        [JsonProperty("amount")]
        public double? Amount { get; set; }

        [JsonProperty("count")]
        public long? Count { get; set; }

        internal long? Timestamp { get => this.timestamp; set => this.timestamp = value; }

        public System.DateTime Time => TimeConverter.FromTimestamp(this.timestamp);
    }
}

namespace WooXVendor.Models.Private
{
    [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
    internal enum WooXPositionSide
    {
        Both,
        Long,
        Short
    }
}
