/*
 * Reads a candle list from JSON for DerivativeCandlesResult, which names this converter in its
 * JsonConverter attribute. The payload is taken as a container of rows, each an array whose
 * positions 0 to 5 hold millisecond time, open, high, low, close and volume. Each row becomes one
 * FuturesCandle, kept in order. Writing is a no-op.
 */
using System;
using System.Collections.Generic;
using System.Runtime.ConstrainedExecution;
using System.Runtime.ExceptionServices;
using 냬;
using TradingPlatform.BusinessLayer;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace KuCoinVendor.API.DerivativeExchange
{
    #region BDataResult

    [JsonConverter(typeof(JsonDerivativeCandleItemConverter))]
    internal class DerivativeCandlesResult
    {
        private IList<FuturesCandle> candles;
        public IList<FuturesCandle> Candles
        {
            get
            {
                return candles;
            }
            set
            {
                candles = value;
            }
        }
    }
    #endregion
}
namespace KuCoinVendor.API.DerivativeExchange
{
    public class JsonDerivativeCandleItemConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return true;
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // Exceptions from this read are outside the try and reach the caller.
            var jToken = serializer.Deserialize<JContainer>(reader);
            try
            {
                var res = new DerivativeCandlesResult()
                {
                    Candles = new List<FuturesCandle>()
                };
                foreach (var jToken1 in jToken)
                {
                    var historyItem = new FuturesCandle()
                    {
                        Time = DateTimeOffset.FromUnixTimeMilliseconds(jToken1[0].Value<long>()).UtcDateTime,
                        Open = jToken1[1].Value<double>(),
                        High = jToken1[2].Value<double>(),
                        Low = jToken1[3].Value<double>(),
                        Close = jToken1[4].Value<double>(),
                        Volume = jToken1[5].Value<double>()
                    };
                    res.Candles.Add(historyItem);
                }
                return res;
            }
            catch { }
            return null;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            
        }
    }
}
