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

    // The ticker's day bar (open, high, low, close, volume, amount, count, its time) is the part's WooXKline.
    internal partial class WooXTicker : WooXKline
    {
        internal long? Timestamp { get => this.timestamp; set => this.timestamp = value; }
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
