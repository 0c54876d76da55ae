/*
 * Turns a JSON array of candle rows into a JsonSpotCandleItem with one Candle per row, in input
 * order. Json.NET uses it through the JsonConverter attribute on JsonSpotCandleItem, and it only
 * reads. Any exception while parsing makes the whole result null rather than a partial list.
 */
using KuCoinVendor.API;
using KuCoinVendor.API.SpotExchange.Data;
using KuCoinVendor.API.SpotExchange.Models;
using Newtonsoft.Json;

namespace KuCoinVendor.API.SpotExchange
{
    using System;
    using System.Collections.Generic;
    using Newtonsoft.Json.Linq;

    public class JsonSpotCandleItemConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return true;
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var j = serializer.Deserialize<JContainer>(reader);

            try
            {
                var item = new JsonSpotCandleItem()
                {
                    Candles = new List<Candle>()
                };

                foreach (var g in j)
                {
                    // Rows are positional: time in Unix seconds, then open, close, high, low,
                    // volume, amount, so close comes before high and low. For [1566789720, 1.0,
                    // 2.0, 3.0, 0.5, 10, 20], Open is 1.0, Close 2.0, High 3.0 and Low 0.5, with
                    // the time converted to a UTC DateTime.
                    var candle = new Candle()
                    {
                        Time = DateTimeOffset.FromUnixTimeSeconds(g[0].Value<long>()).UtcDateTime,
                        Open = g[1].Value<double>(),
                        Close = g[2].Value<double>(),
                        High = g[3].Value<double>(),
                        Low = g[4].Value<double>(),
                        Volume = g[5].Value<double>(),
                        Amount = g[6].Value<double>()
                    };

                    item.Candles.Add(candle);
                }
            
                return item;
            }
            catch
            {
            }
        
            return null;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
        }
    }
}
