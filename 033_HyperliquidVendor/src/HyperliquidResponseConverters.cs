/*
 * Newtonsoft.Json converters that read three REST responses by hand from JSON tokens. The
 * place-order converter walks down to the first per-order status and turns it into an order id
 * plus a success flag. The perpetual and spot symbol converters expect a two-element array holding
 * metadata and market data, and split it into a response object. CanConvert returns true for every
 * type.
 */
using System;
using System.Linq;

using Newtonsoft.Json;
using HyperliquidVendor.API;
using Newtonsoft.Json.Linq;
using HyperliquidVendor.API.REST.Responses;
using HyperliquidPlaceOrderResponse = HyperliquidVendor.Accounts.Responses.HyperliquitOrderUpdatesStatusResponse;
using HyperliquidSpotSymbolsResponse = HyperliquidVendor.Accounts.Responses.HyperliquitSpotSymbolsResponse;
using HyperliquidSpotToken = HyperliquidVendor.Accounts.Responses.S_Token;
using HyperliquidSpotPairs = HyperliquidVendor.Accounts.Responses.S_Pair;

namespace HyperliquidVendor
{
    internal class HyperliquidPlaceOrderResponseConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return true;
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // The whole value is loaded as a JToken first, so no shape is enforced here; missing
            // paths just give null through the ?. chain.
            Newtonsoft.Json.Linq.JToken dataToken = serializer.Deserialize<Newtonsoft.Json.Linq.JToken>(reader);

            var orders = dataToken?.SelectToken(a.m.냾())?.ToString();
            var status = dataToken?.SelectToken(a.m.낓())?.SelectToken(a.m.낻())?.ToString();
            var statusData = dataToken?.SelectToken(a.m.낓())?.SelectToken(a.m.냇());
            // This array holds the per-order statuses; only its first element is examined below.
            JArray? resting = statusData?.SelectToken(a.m.냐())?.Value<JArray>();

            string? oid = null;
            bool success = false;
            // An empty or missing array leaves oid null and success false.
            if (resting?.Count > 0)
            {
                JToken? statusTp = resting.FirstOrDefault();
                if (statusTp?.Type == JTokenType.Object)
                {
                    JToken statusToken = statusTp.SelectToken(a.m.냝());
                    JToken filledToken = statusTp.SelectToken(a.m.냂());
                    // Either of two tokens counts as success, and the first one is checked first.
                    // Each carries a numeric id, which is converted to the oid string.
                    if (statusToken != null)
                    {
                        oid = statusToken.SelectToken(a.m.냜())?.Value<Int64>().ToString();
                        success = true;
                    }
                    else if (filledToken != null)
                    {
                        oid = filledToken.SelectToken(a.m.냜())?.Value<Int64>().ToString();
                        success = true;
                    }
                    else // в статус - ошибка error: string
                    {
                        // When neither token is present, the error text goes into oid and success
                        // is false. oid is therefore an order id only when success is true.
                        oid = statusTp.SelectToken(a.m.냻())?.Value<string>();
                        success = false;
                    }
                }
            }

            return new HyperliquidPlaceOrderResponse(oid, success);
        }

        public override void WriteJson(JsonWriter writer, object? value, JsonSerializer serializer)
        { }
    }

    internal class HyperliquidPerpSymbolsResponseConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return true;
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            JArray jArray = JArray.Load(reader);

            // Anything other than a two-element array is rejected with a
            // JsonSerializationException.
            if (jArray.Count != 2)
            {
                throw new JsonSerializationException(a.m.냁());
            }

            // Первый элемент должен быть массивом символов
            var symbols = ((JObject?)jArray[0])?[a.m.냱()]?.ToObject<HyperliquidSymbol[]>(serializer);

            // Второй элемент должен быть массивом рыночных данных
            HyperliquidPerpSymbolsMarketData[]? marketData = jArray[1]?.ToObject<HyperliquidPerpSymbolsMarketData[]>(serializer);

            // If the first element lacks the symbols property, Symbols is null. If the second
            // element is null, MarketData is null.
            return new HyperliquidPerpSymbolsResponse
            {
                Symbols = symbols,
                MarketData = marketData
            };
        }

        public override void WriteJson(JsonWriter writer, object? value, JsonSerializer serializer)
        { }
    }

    internal class HyperliquidSpotSymbolsResponseConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return true;
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            JArray jArray = JArray.Load(reader);

            // Uses the same two-element rule as the perpetual converter.
            if (jArray.Count != 2)
            {
                throw new JsonSerializationException(a.m.냁());
            }

            // Первый элемент должен быть массивом символов
            JObject universeObject = (JObject)jArray[0];
            // Missing token or pair lists fall back to empty arrays, unlike the perpetual
            // converter, which leaves them null. The cast on the previous line requires the first
            // element to be a JSON object.
            var tokens = universeObject[a.m.냠()]?.ToObject<HyperliquidSpotToken[]>(serializer) ?? new HyperliquidSpotToken[0];
            var pairs = universeObject[a.m.냱()]?.ToObject<HyperliquidSpotPairs[]>(serializer) ?? new HyperliquidSpotPairs[0];

            // Второй элемент должен быть массивом рыночных данных
            HyperliquidSpotSymbolsMarketData[]? marketData = jArray[1]?.ToObject<HyperliquidSpotSymbolsMarketData[]>(serializer) ?? new HyperliquidSpotSymbolsMarketData[0];

            // Tokens and pairs come from the first element and market data from the second. All
            // three arrays are non-null here.
            return new HyperliquidSpotSymbolsResponse
            {
                Tokens = tokens,
                Pairs = pairs,
                MarketData = marketData
            };
        }

        public override void WriteJson(JsonWriter writer, object? value, JsonSerializer serializer)
        { }
    }
}
