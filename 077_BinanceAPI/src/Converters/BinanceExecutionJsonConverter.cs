/*
 * Builds a BinanceExecution from an event object whose order data sits under "o", "so" or "ao".
 * When that value is an object, the fields are read from it; otherwise they are read from the
 * outer object itself. Several fields pass more than one candidate key to the GetValue extension,
 * and missing single keys fall back to defaults. A missing order value, or any exception, yields
 * null.
 */
using BinanceAPI.Extensions;
using BinanceAPI.Models.Trading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;

namespace BinanceAPI.Converters;

public class BinanceExecutionJsonConverter : JsonConverter<BinanceExecution?>
{
    public override void WriteJson(JsonWriter writer, BinanceExecution? value, JsonSerializer serializer) { }

    public override BinanceExecution? ReadJson(JsonReader reader, Type objectType, BinanceExecution? existingValue, bool hasExistingValue, JsonSerializer serializer)
    {
        try
        {
            var responseObject = serializer.Deserialize<JObject>(reader);
            // Read before responseObject may be replaced by the nested order object, after which
            // this outer key would no longer be reachable.
            var eventsRoute = responseObject["fs"]?.Value<string>();
            // The first key present wins, checked in the order "o", "so", "ao"; if none exists the
            // event is not treated as an execution.
            var ordObject = responseObject?["o"] ?? responseObject?["so"] ?? responseObject?["ao"];
            if (ordObject == null) return null;
            // Only a nested object replaces the source. A scalar such as a string under "o" keeps
            // the outer object as the place every field is read from.
            if (ordObject.Type == JTokenType.Object) responseObject = ordObject.Value<JObject>();
            // Keys are case-sensitive, so pairs such as "q"/"Q", "t"/"T" and "l"/"L" feed
            // different fields. A present key whose value cannot convert throws and ends in null.
            // TrailingDelta and GoodTillDate stay null when absent rather than taking 0.
            return new()
            {
                Symbol = responseObject!["s"]?.Value<string>(),
                OrderId = responseObject.GetValue<long>(defaultValue: default, "si", "i", "aid"),
                OrderListId = responseObject["g"]?.Value<int>() ?? default,
                ClientOrderId = responseObject.GetValue<string>(defaultValue: null, "c", "caid"),
                Price = responseObject["p"]?.Value<decimal>() ?? default,
                AveragePrice = responseObject["ap"]?.Value<decimal>() ?? default,
                OriginQuantity = responseObject["q"]?.Value<decimal>() ?? default,
                ExecutedQuantity = responseObject.GetValue<decimal>(defaultValue: default, "z", "aq"),
                CumulativeQuoteQuantity = responseObject["Z"]?.Value<decimal>() ?? default,
                Status = responseObject.GetValue<string>(defaultValue: null, "os", "X"),
                TimeInForce = responseObject["f"]?.Value<string>(),
                OrderType = (responseObject["o"] ?? responseObject["st"])?.Value<string>(),
                Side = responseObject["S"]?.Value<string>(),
                StopPrice = responseObject.GetValue<decimal>(defaultValue: default, "P", "sp", "tp"),
                IcebergQuantity = responseObject["F"]?.Value<decimal>() ?? default,
                Time = responseObject["O"]?.Value<long>() ?? default,
                UpdateTime = responseObject["E"]?.Value<long>() ?? default,
                OriginQuoteOrderQuantity = responseObject["Q"]?.Value<decimal>() ?? default,
                ExecutionType = responseObject["x"]?.Value<string>(),
                TradeId = responseObject["t"]?.Value<long>() ?? default,
                TransactionTime = responseObject["T"]?.Value<long>() ?? default,
                TriggerTime = responseObject.GetValue<long>(defaultValue: default, "tt"),
                CommissionAmount = responseObject["n"]?.Value<decimal>() ?? default,
                CommissionAsset = responseObject["N"]?.Value<string>(),
                RejectReason = responseObject["r"]?.Value<string>(),
                LastExecutedPrice = responseObject["L"]?.Value<decimal>() ?? default,
                LastExecutedQuantity = responseObject["l"]?.Value<decimal>() ?? default,
                LastQuoteAssetTransactedQuantity = responseObject["Y"]?.Value<decimal>() ?? default,
                IsInOrderBook = responseObject["w"]?.Value<bool>() ?? default,
                IsMakerSide = responseObject["m"]?.Value<bool>() ?? default,
                OriginalClientOrderId = responseObject["C"]?.Value<string>()!,
                RealizedProfit = responseObject["rp"]?.Value<decimal>() ?? default,
                ActivationPrice = responseObject["AP"]?.Value<decimal>() ?? default,
                CallbackRate = responseObject["cr"]?.Value<decimal>() ?? default,
                ClosePosition = responseObject["cp"]?.Value<bool>() ?? default,
                PositionSide = responseObject["ps"]?.Value<string>()!,
                ReduceOnly = responseObject["R"]?.Value<bool>() ?? default,
                WorkingType = responseObject["wt"]?.Value<string>()!,
                TrailingDelta = responseObject["d"]?.Value<long>(),
                GoodTillDate = responseObject["gtd"]?.Value<long>(),
                EventsRoute = eventsRoute,
            };
        }
        catch { }
        // Reached after any exception, including a top-level token that cannot be read as an
        // object.
        return null;
    }
}
