/*
 * Json.NET maps exchange replies onto these types through their JsonProperty names. HuobiGlobalAPI
 * holds the status and error fields shared by every reply. HuobiGlobalAPICandle<T> adds a typed
 * "data" payload, and its copy constructor lets a reply already read as the base type be turned
 * into a typed one. HuobiGlobalDirectionCandle is one bar whose "id" is a Unix time in seconds.
 * The two waiter classes fix the generic type of ResponseWaiter, one for the plain reply and one
 * for a reply holding a candle array, and pass a long key to it.
 */
using Newtonsoft.Json;
using System;
using TradingPlatform.BusinessLayer.Integration;

namespace HuobiGlobalFullVendor.API
{
    /// <summary>
    /// Each JsonProperty string must match the wire key exactly, so "err-code" and "err-msg" land
    /// in ErrorCode and ErrorMessage despite the hyphens.
    /// </summary>
    class HuobiGlobalAPI
    {
        private string id;
        private string rep;
        private long wsid;
        private string status;
        private string errCode;
        private string errMsg;

        [JsonProperty("id")]
        public string Id
        {
            get => id;
            set => id = value;
        }

        [JsonProperty("rep")]
        public string Rep
        {
            get => rep;
            set => rep = value;
        }

        [JsonProperty("wsid")]
        public long Wsid
        {
            get => wsid;
            set => wsid = value;
        }

        [JsonProperty("status")]
        public string Status
        {
            get => status;
            set => status = value;
        }

        [JsonProperty("err-code")]
        public string ErrorCode
        {
            get => errCode;
            set => errCode = value;
        }

        [JsonProperty("err-msg")]
        public string ErrorMessage
        {
            get => errMsg;
            set => errMsg = value;
        }

        public HuobiGlobalAPI()
        {
        }

        /// <summary>
        /// Copies all six fields; a null copy throws NullReferenceException on the first read.
        /// </summary>
        public HuobiGlobalAPI(HuobiGlobalAPI copy)
        {
            Id = copy.Id;
            Rep = copy.Rep;
            Wsid = copy.Wsid;
            Status = copy.Status;
            ErrorCode = copy.ErrorCode;
            ErrorMessage = copy.ErrorMessage;
        }
    }

    /// <summary>
    /// The key goes to the base constructor unchanged.
    /// </summary>
    class HuobiGlobalSubscribeResponseWaiter : ResponseWaiter<HuobiGlobalAPI>
    {
        public HuobiGlobalSubscribeResponseWaiter(long key) : base(key)
        {
        }
    }

    class HuobiGlobalCandleResponseWaiter : ResponseWaiter<HuobiGlobalAPICandle<HuobiGlobalDirectionCandle[]>>
    {
        public HuobiGlobalCandleResponseWaiter(long key) : base(key)
        {
        }
    }

    class HuobiGlobalAPICandle<T> : HuobiGlobalAPI
    {
        private T data;

        [JsonProperty("data")]
        public T Data
        {
            get => data;
            set => data = value;
        }

        public HuobiGlobalAPICandle()
        {
        }

        /// <summary>
        /// Only the base fields are copied, so Data stays default(T), which is null for an array
        /// type, until it is set.
        /// </summary>
        public HuobiGlobalAPICandle(HuobiGlobalAPI copy) : base(copy)
        {
        }
    }

    class HuobiGlobalDirectionCandle
    {
        private long id;
        private double open;
        private double close;
        private double low;
        private double high;
        private double amount;
        private double vol;
        private long count;

        [JsonProperty("id")]
        public long Id
        {
            get => id;
            set => id = value;
        }
        /// <summary>
        /// Id counts seconds since the Unix epoch in UTC, so Id 3600 gives 01:00:00 on the epoch
        /// day; a value outside DateTimeOffset's range throws ArgumentOutOfRangeException.
        /// </summary>
        public DateTime Time => DateTimeOffset.FromUnixTimeSeconds(Id).UtcDateTime;

        [JsonProperty("open")]
        public double Open
        {
            get => open;
            set => open = value;
        }

        [JsonProperty("close")]
        public double Close
        {
            get => close;
            set => close = value;
        }

        [JsonProperty("low")]
        public double Low
        {
            get => low;
            set => low = value;
        }

        [JsonProperty("high")]
        public double High
        {
            get => high;
            set => high = value;
        }

        [JsonProperty("amount")]
        public double Amount
        {
            get => amount;
            set => amount = value;
        }

        [JsonProperty("vol")]
        public double Volume
        {
            get => vol;
            set => vol = value;
        }

        /// <summary>
        /// The wire key "count" is exposed under the name Ticks.
        /// </summary>
        [JsonProperty("count")]
        public long Ticks
        {
            get => count;
            set => count = value;
        }

        public override string ToString()
        {
            // Uses the 24-hour HH, so a bar at 13:05 prints as 13:05:00 and not 01:05:00.
            return Time.ToString("yyyy-MM-dd HH:mm:ss");
        }
    }
}
