/*
 * Turns a candle sent as a bare JSON array into a CoinbaseCandle through the converter attached to
 * the class. The converter reads six positions in a fixed order, and the candle only holds the
 * values.
 */
namespace CoinbaseProVendor.API
{
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using TradingPlatform.BusinessLayer;


    [JsonConverter(typeof(CoinbaseCandleDataJsonConverter))]
    public class CoinbaseCandle
    {
        private long time;
        private double open;
        private double high;
        private double low;
        private double close;
        private double volume;

        public long Time { get => time; set => time = value; }
        public double Open { get => open; set => open = value; }
        public double High { get => high; set => high = value; }
        public double Low { get => low; set => low = value; }
        public double Close { get => close; set => close = value; }
        public double Volume { get => volume; set => volume = value; }
    }

    public class CoinbaseCandleDataJsonConverter : JsonConverter
    {
        public override bool CanConvert(System.Type objectType)
        {
            return true;
        }

        public override object ReadJson(JsonReader reader, System.Type objectType, object existingValue, JsonSerializer serializer)
        {
            // The whole token is read as an array whose positions map as time, low, high, open,
            // close, volume, so [1700000000, 99.5, 101.2, 100.0, 100.8, 12.3] gives Low 99.5, High
            // 101.2 and Open 100.0.
            JArray array = serializer.Deserialize<JArray>(reader);

            try
            {
                var candle = new CoinbaseCandle()
                {
                    Time = array[0].Value<long>(),
                    Low = array[1].Value<double>(),
                    High = array[2].Value<double>(),
                    Open = array[3].Value<double>(),
                    Close = array[4].Value<double>(),
                    Volume = array[5].Value<double>()
                };
                return candle;
            }
            catch
            {
            }

            // Reached when an element is missing or cannot be converted, so the caller gets null
            // rather than an exception.
            return default;

        }
        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
        }
    }
}
