/*
 * Reads one JSON order object into a BinanceOrder and covers several response shapes. For fields
 * such as the id, client id, status, type, stop price and time, it passes the GetValue extension a
 * default and a list of alternative key names. The converter claims only BinanceOrder. Any
 * exception while reading yields null rather than a partly filled order.
 */
using BinanceAPI.Extensions;
using BinanceAPI.Models.Trading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BinanceAPI.Converters;

public class BinanceOrderJsonConverter : JsonConverter
{
    public override void WriteJson(JsonWriter writer, object? value, JsonSerializer serializer)
    {
    }
    
    public override object? ReadJson(JsonReader reader, Type objectType, object? existingValue, JsonSerializer serializer)
    {
        try
        {
            var jObject = serializer.Deserialize<JObject?>(reader);
            if (jObject is null)
            {
                return null;
            }

            // Absent keys fall back to 0, false or null. Reads typed as decimal? before the ??
            // also turn an explicit JSON null into 0. The non-nullable reads, such as avgPrice or
            // updateTime, would throw on one, and the whole result would become null. IsIsolated,
            // TrailingDelta and GoodTillDate stay null when the key is absent, so a value that was
            // not sent is distinct from false or 0.
            var order = new BinanceOrder
            {
                Symbol = jObject["symbol"]?.Value<string>(),
                OrderId = jObject.GetValue(0L, ["strategyId", "orderId", "algoId"]),
                OrderListId = jObject["orderListId"]?.Value<int>() ?? 0,
                ClientOrderId = jObject.GetValue<string?>(null, ["newClientStrategyId", "clientOrderId", "clientAlgoId"]),
                OriginalClientOrderId = jObject["origClientOrderId"]?.Value<string>(),
                Price = jObject["price"]?.Value<decimal?>() ?? 0,
                AveragePrice = jObject["avgPrice"]?.Value<decimal>() ?? 0,
                OriginQuantity = jObject.GetValue(0M, ["origQty", "quantity"]),
                ExecutedQuantity = jObject["executedQty"]?.Value<decimal?>() ?? 0,
                CumulativeQuoteQuantity = jObject["cummulativeQuoteQty"]?.Value<decimal?>() ?? 0,
                Status = jObject.GetValue<string?>(null, ["strategyStatus", "status", "algoStatus"]),
                TimeInForce = jObject["timeInForce"]?.Value<string>(),
                OrderType = jObject.GetValue<string?>(null, ["strategyType", "type", "orderType"]),
                Side = jObject["side"]?.Value<string>(),
                StopPrice = jObject.GetValue(0M, ["stopPrice", "triggerPrice"]),
                IcebergQuantity = jObject.GetValue<decimal?>(null, ["icebergQty", "icebergQuantity"]) ?? 0,
                Time = jObject.GetValue(0L, ["time", "transactTime", "bookTime", "createTime"]),
                UpdateTime = jObject["updateTime"]?.Value<long>() ?? 0,
                TriggerTime = jObject.GetValue(0L, ["triggerTime"]),
                IsWorking = jObject["isWorking"]?.Value<bool>() ?? false,
                OriginQuoteOrderQuantity = jObject["origQuoteOrderQty"]?.Value<decimal?>() ?? 0,
                ActivationPrice = jObject["activatePrice"]?.Value<decimal?>() ?? 0,
                CallbackRate = jObject.GetValue(0M, ["priceRate", "callbackRate"]),
                ClosePosition = jObject["closePosition"]?.Value<bool>() ?? false,
                PositionSide = jObject["positionSide"]?.Value<string>(),
                ReduceOnly = jObject["reduceOnly"]?.Value<bool>() ?? false,
                WorkingType = jObject["workingType"]?.Value<string>(),
                IsIsolated = jObject["isIsolated"]?.Value<bool?>(),
                Code = jObject["code"]?.Value<int>() ?? 0,
                Message = jObject["msg"]?.Value<string>(),
                TrailingDelta = jObject["trailingDelta"]?.Value<long>(),
                GoodTillDate = jObject["goodTillDate"]?.Value<long>()
            };

            return order;
        }
        catch { }

        // Reached only when reading threw, because the empty catch turns any unexpected order JSON
        // into null.
        return null;
    }

    /// <summary>
    /// The non-generic JsonConverter base does not fix a target type, so this check decides use.
    /// Only an exact BinanceOrder type matches, and subclasses do not.
    /// </summary>
    public override bool CanConvert(Type objectType)
    {
        return objectType == typeof(BinanceOrder);
    }
}
