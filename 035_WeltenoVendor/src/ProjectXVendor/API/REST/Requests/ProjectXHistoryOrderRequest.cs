/*
 * Request body asking for one account's orders between two timestamps. By default Newtonsoft
 * writes an offset or a Z suffix depending on each DateTime's Kind.
 */
using System;
using System.Reflection;

using Newtonsoft.Json;

namespace ProjectXVendor.API.REST.Requests
{
    [Obfuscation(Exclude = true)]
    class ProjectXHistoryOrderRequest
    {
        [JsonProperty("accountId")]
        public int AccountId
        {
            get;
            set;
        }

        [JsonProperty("startTimestamp")]
        public DateTime StartTimestamp
        {
            get;
            set;
        }

        [JsonProperty("endTimestamp")]
        public DateTime EndTimestamp
        {
            get;
            set;
        }
    }
}
