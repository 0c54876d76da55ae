/*
 * Holds one order request read from JSON, with each member filled from the key named in its
 * JsonProperty attribute. Keys absent from the payload leave the nullable members null, the
 * strings null and IsPOT false. Time converts the raw TimeValue to a DateTime on each read.
 */
using System;
using BellaVio.API;
using Newtonsoft.Json;

namespace BellaVio.Data
{
    internal class OrderRequestRecord
    {
        [JsonProperty("TIME")]
        public long? TimeValue;

        [JsonProperty("POT")]
        public bool IsPOT { get; set; }

        [JsonProperty("REC_ID")]
        public string RecordId { get; set; }

        [JsonProperty("REQ_ID")]
        public string RequestId { get; set; }

        [JsonProperty("ACCT")]
        public string Account { get; set; }

        [JsonProperty("SYM")]
        public string Symbol { get; set; }

        [JsonProperty("DUR")]
        public ValratecOrderDuration? OrderDuration { get; set; }

        [JsonProperty("REQ_TYPE")]
        public ValratecOrderRequestType? RequestType { get; set; }

        [JsonProperty("SIDE")]
        public ValratecOrderSide? OrderSide { get; set; }

        [JsonProperty("ORD_TYPE")]
        public ValratecOrderType? OrderType { get; set; }

        [JsonProperty("QUANT")]
        public double? Quantity { get; set; }

        [JsonProperty("PRICE")]
        public double? Price { get; set; }

        [JsonProperty("AUX_PRICE")]
        public double? TriggerPrice { get; set; }

        [JsonProperty("TRADER")]
        public string Trader { get; set; }

        public DateTime Time
        {
            get
            {
                // A missing timestamp yields DateTime.MinValue (the default) without calling the
                // converter.
                if (!this.TimeValue.HasValue)
                    return default(DateTime);
                // Integer division by one million drops the remainder before conversion, e.g.
                // 1700000000123456 becomes 1700000000. The quotient is still a nullable long, but
                // it has a value because of the check above.
                return TimeConverter.FromUnixTime(this.TimeValue / 1000000L);
            }
        }
    }
}
