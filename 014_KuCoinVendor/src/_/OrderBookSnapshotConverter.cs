/*
 * Builds an OrderBookSnapshot from JSON by hand. It reads the whole token and takes the sequence.
 * It then turns each ask and bid entry, a two-element array of price then size, into an
 * OrderBookLevel stamped with that sequence and a side value. Any exception during the read is
 * swallowed, and null is returned instead of a partial snapshot.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using 냬;

namespace 납;

internal class OrderBookSnapshotConverter : JsonConverter
{
    /// <summary>
    /// Returns true for any type; the converter is chosen through the attribute on
    /// OrderBookSnapshot.
    /// </summary>
    public override bool CanConvert(Type objectType)
    {
        return true;
    }

    public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
    {
        JToken obj = serializer.Deserialize<JToken>(reader);
        OrderBookSnapshot obj2 = new OrderBookSnapshot();
        try
        {
            obj2.Sequence = obj.SelectToken(a.ai.냨())?.ToObject<long>();
            JToken jToken = obj.SelectToken(a.ai.냩());
            if (jToken != null)
            {
                List<OrderBookLevel> list = new List<OrderBookLevel>();
                foreach (JToken item in jToken)
                {
                    // Sequence.Value throws when no sequence was read, and the catch turns that
                    // into a null result. item[0] is the price and item[1] the size: for example,
                    // [101.5, 2] gives Price 101.5 and Size 2, with side 냃낷.
                    list.Add(new OrderBookLevel
                    {
                        Price = item[0].Value<double>(),
                        Size = item[1].Value<double>(),
                        Sequence = obj2.Sequence.Value,
                        Side = 냬냳.냃낷
                    });
                }

                obj2.Asks = list.ToArray();
            }

            // Bids mirror asks but take side 냃냂. A missing array leaves Bids null rather than
            // empty.
            JToken jToken2 = obj.SelectToken(a.ai.냗());
            if (jToken2 != null)
            {
                List<OrderBookLevel> list2 = new List<OrderBookLevel>();
                foreach (JToken item2 in jToken2)
                {
                    list2.Add(new OrderBookLevel
                    {
                        Price = item2[0].Value<double>(),
                        Size = item2[1].Value<double>(),
                        Sequence = obj2.Sequence.Value,
                        Side = 냬냳.냃냂
                    });
                }

                obj2.Bids = list2.ToArray();
            }

            return obj2;
        }
        catch
        {
        }

        // Reached only after an exception; malformed levels or a missing sequence give null, not a
        // partial snapshot.
        return null;
    }

    public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
    {
    }
}
