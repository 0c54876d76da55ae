/*
 * Turns one JSON change token into a Level2Change by reading a sequence number and a
 * comma-separated text of price, side and size, and copies the sequence into the OrderBookLevel it
 * builds. Any failure while reading yields null instead of an exception, and writing produces no
 * output.
 */
namespace KuCoinVendor.API.DerivativeExchange
{
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using OrderBookLevel = 납.OrderBookLevel;
    using 냬냳 = 냬.냬냳;
    using Level2Change = 냬.Level2Change;

    public class JsonDerivativeLevel2ChangesConverter : JsonConverter 
    {
        public override bool CanConvert(System.Type objectType)
        {
            return true;
        }

        public override object ReadJson(JsonReader reader, System.Type objectType, object existingValue, JsonSerializer serializer)
        {
            var jo = serializer.Deserialize<JToken>(reader);

            var svalue = new Level2Change();

            try
            {
                svalue.Seqence = jo.SelectToken(a.ai.냨())?.ToObject<long>();

                // Fields are read by position after splitting on commas (0 price, 1 side, 2 size),
                // so "100.5,X,3" gives price 100.5 and size 3.
                string[] values = jo.SelectToken(a.ai.냺())?.ToObject<string>().Split(',');

                // Invariant culture keeps the dot as the decimal separator whatever the machine
                // locale is.
                svalue.Item = new OrderBookLevel()
                {
                    Price = double.Parse(values[0], System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture),
                    Sequence = svalue.Seqence,
                    Side = values[1] == a.ai.낳() ? 냬냳.냃낿 : 냬냳.넊낮,
                    Size = double.Parse(values[2], System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture),
                };

                return svalue;

            }
            catch
            {

            }

            // Reached only after the catch runs; for example, a missing change field leaves values
            // null and indexing it throws.
            return null;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
        }
    }
}
