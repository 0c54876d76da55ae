/*
 * Maps one aggregated-trade JSON object with single-letter keys to a BinanceAggregatedTrade. A
 * null token, or an exception while converting a value, gives null instead of a partial object.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BinanceAPI.Models.MarketData;
using System;

namespace BinanceAPI.Converters
{
	public class BinanceAggregatedTradeJsonConverter : JsonConverter<BinanceAggregatedTrade>
	{
        public override void WriteJson(JsonWriter writer, BinanceAggregatedTrade? value, JsonSerializer serializer)
        {
        }

        public override BinanceAggregatedTrade? ReadJson(JsonReader reader, Type objectType, BinanceAggregatedTrade existingValue, bool hasExistingValue, JsonSerializer serializer)
		{
            try
            {
                var jobject = serializer.Deserialize<JObject>(reader);

                if (jobject == null)
					return null;

				// Every field except Symbol gets a fixed fallback when its key is missing, so ids
				// and times become 0L, price and quantity zero, and the maker flag false.
				return new BinanceAggregatedTrade()
                {
                    Symbol = jobject["s"]?.Value<string>(),
                    Id = jobject["a"]?.Value<long>() ?? 0L,
                    Price = jobject["p"]?.Value<decimal>() ?? decimal.Zero,
                    Quantity = jobject["q"]?.Value<decimal>() ?? decimal.Zero,
                    FirstTradeId = jobject["f"]?.Value<long>() ?? 0L,
                    LastTradeId = jobject["l"]?.Value<long>() ?? 0L,
                    Time = jobject["T"]?.Value<long>() ?? 0L,
                    EventTime = jobject["E"]?.Value<long>() ?? 0L,
                    IsBuyerMarketMaker = jobject["m"]?.Value<bool>() ?? false,
                };
            }
			catch { }

			return null;
		}
	}
}
