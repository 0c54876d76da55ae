/*
 * Turns one raw strategy event object into a StrategyEvent or one of its subclasses, choosing the
 * subclass from the second entry of its PATH array and deserializing VALUE into that subclass's
 * typed property. The shared fields (event id, strategy id, raw value and path) are then copied
 * onto whichever instance was built.
 */
using BellaVio.API.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;

namespace BellaVio.API.Models
{
    public class ValratecStrategyEventValueToJsonConverter : JsonConverter
    {
        /// <summary>
        /// Accepts any type; it is tied to StrategyEvent through the attribute on that class rather
        /// than by checks here.
        /// </summary>
        public override bool CanConvert(Type objectType)
        {
            return true;
        }

        public override bool CanRead
        {
            get
            {
                return true;
            }
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            try
            {
                // The whole object is read first so its fields can be queried by name in any
                // order.
                var jObj = serializer.Deserialize<JContainer>(reader);
                global::BellaVio.API.Contracts.StrategyEvent evt = null;
                // If PATH is absent, SelectToken yields null and this call throws, which lands in
                // the catch below.
                var path = jObj.SelectToken("PATH").ToObject<string[]>();
                // A path such as ["A","Submission"] gives type "Submission"; a one-entry path
                // gives null and falls through to a plain StrategyEvent.
                string type = path.Length > 1 ? path[1] : null;
                // Matching is exact and case-sensitive, so any other spelling also produces the
                // base StrategyEvent.
                switch (type)
                {
                    case "STRATEGY_INFO":
                        evt = new global::BellaVio.API.Contracts.StrategyInfoEvent()
                        {
                            StrategyInfo = jObj.SelectToken("VALUE")?.ToObject<global::BellaVio.API.Contracts.StrategyInfo>()
                        };
                        break;
                    case "Submission":
                        evt = new global::BellaVio.API.Contracts.OrderStatusEvent()
                        {
                            // A missing VALUE leaves OrderStatus null.
                            OrderStatus = jObj.SelectToken("VALUE")?.ToObject<ValratecOrderStatus>()
                        };
                        break;
                    case "VirtualSubmission":
                        evt = new global::BellaVio.API.Contracts.SubmitInfoEvent()
                        {
                            SubmitInfo = jObj.SelectToken("VALUE")?.ToObject<global::BellaVio.API.Contracts.SubmitInfo>()
                        };
                        break;
                    default:
                        evt = new global::BellaVio.API.Contracts.StrategyEvent();
                        break;
                }
                JToken tokenEvt = jObj.SelectToken("EVT_ID");
                if (tokenEvt != null)
                    evt.EventId = tokenEvt?.ToString();
                JToken tokenStrat = jObj.SelectToken("STRAT_ID");
                if (tokenStrat != null)
                    evt.StrategyId = tokenStrat?.ToString();
                // A scalar VALUE goes to Value and an object VALUE to ValueObj, so typed events
                // also keep the raw object; an array VALUE sets neither.
                if (jObj.SelectToken("VALUE") is JValue val)
                    evt.Value = val;
                else if (jObj.SelectToken("VALUE") is JObject obj)
                    evt.ValueObj = obj;
                evt.ParamId = path;
                evt.PropertyId = type;
                // ParentParamId is the first path entry, "A" in the example above; an empty path
                // leaves it null.
                if(evt.ParamId.Length != 0)
                    evt.ParentParamId = evt.ParamId[0];
                return evt;
            }
            catch
            {
            }
            // Any failure while reading returns whatever existingValue the serializer passed in,
            // instead of a partly built event.
            return existingValue;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            
        }
    }
}
namespace BellaVio.API.Contracts
{
    internal class StrategyInfoEvent : StrategyEvent
    {
        StrategyInfo evtCtx;
        public StrategyInfo StrategyInfo
        {
            get { return evtCtx; }
            set { evtCtx = value; }
        }
    }

    internal class StrategyInfo
    {
        [JsonProperty("STRAT_ID")]
        public long? StrategyId { get; set; }
        [JsonProperty("TRADER")]
        public string Trader { get; set; }
        [JsonProperty("STRAT_TYPE")]
        public StrategyKind? StrategyType { get; set; }
        [JsonProperty("INPUT_PARAMS")]
        public string[] Parameters { get; set; }
    }

    internal class OrderStatusEvent : StrategyEvent
    {
        ValratecOrderStatus? status;
        public ValratecOrderStatus? OrderStatus
        {
            get { return status; }
            set { status = value; }
        }
    }

    internal class SubmitInfoEvent : StrategyEvent
    {
        SubmitInfo evtCtx;
        public SubmitInfo SubmitInfo
        {
            get { return evtCtx; }
            set { evtCtx = value; }
        }
    }
}
