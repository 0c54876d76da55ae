/*
 * Builds an order-entry update request from an order of type 낭냝. The constructor copies MId into
 * RequestId, and PARAM_UPDATES is a flat string array of alternating keys and values.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Linq;

namespace 낭
{
    internal class OrderEntryUpdateRequest : OutgoingMessage
    {
        [JsonProperty("SOE_ID")]
        public long? SoeId { get; set; }

        [JsonProperty("REQUEST_ID")]
        public long? RequestId { get; set; }

        [JsonProperty("SUBMIT_NOW")]
        public bool? SubmitNow { get; set; }

        [JsonProperty("CLOSE_NOW")]
        public bool? CloseNow { get; set; }

        [JsonProperty("PARAM_UPDATES")]
        public string[] ParamUpdates { get; set; }

        public OrderEntryUpdateRequest() : base()
        {
            RequestId = MId;
            Message = a.v.낭냂();
        }

        public OrderEntryUpdateRequest(낭냝 order) : this()
        {
            // Each dictionary pair becomes two entries, so an order with both a symbol and an
            // account gives four strings (key, value, key, value). An order with neither gives an
            // empty array.
            ParamUpdates = BuildParameters(order).SelectMany(pair => new string[] { pair.Key, pair.Value }).ToArray();
        }

        protected virtual IDictionary<string, string> BuildParameters(낭냝 order)
        {
            Dictionary<string, string> list = [];

            if (order.SymbolId != null)
            {
                // Each present value is wrapped between the strings from a.v.낭냭() and a.v.낭너().
                // Null fields get no entry.
                list[a.v.낭낤()] = a.v.낭냭() + order.SymbolId + a.v.낭너();
            }

            if (order.Account != null)
            {
                list[a.v.낭난()] = a.v.낭냭() + order.Account + a.v.낭너();
            }

            return list;
        }
    }
}
