/*
 * Reads an order-book change message into JsonSpotLevel2Changes, taking ask and bid entries from
 * the data.changes path. Each entry is a positional [price, size, sequence] array; asks are tagged
 * Sell and bids Buy. If a side's array is absent, its property stays null rather than empty, and
 * any parse exception discards everything read so far and returns null.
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

    public class JsonSpotLevel2ChangesConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return true;
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var j = serializer.Deserialize<JToken>(reader);

            var item = new JsonSpotLevel2Changes();

            try
            {
                // SelectToken returns null when any segment of the path is missing, which the null
                // checks below rely on.
                var asks = j.SelectToken("data.changes.asks");

                if (asks != null)
                {
                    item.Asks = new List<Level2Change>();

                    foreach (var f in asks)
                    {
                        // For an ask entry [100.5, 2, 42], this yields Price 100.5, Size 2,
                        // Sequence 42 and Side Sell.
                        item.Asks.Add(new Level2Change()
                        {
                            Price = f[0].Value<double>(),
                            Size = f[1].Value<double>(),
                            Sequence = f[2].Value<long>(),
                            Side = Side.Sell
                        });
                    }
                }

                var bids = j.SelectToken("data.changes.bids");

                if (bids != null)
                {
                    item.Bids = new List<Level2Change>();

                    foreach (var f in bids)
                    {
                        item.Bids.Add(new Level2Change()
                        {
                            Price = f[0].Value<double>(),
                            Size = f[1].Value<double>(),
                            Sequence = f[2].Value<long>(),
                            Side = Side.Buy
                        });
                    }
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
