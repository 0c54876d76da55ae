/*
 * Request body for a bar history query. It carries a contract, a time window, a bar unit and unit
 * count, a maximum bar count, and flags for live data and for including a partial bar.
 */
using System;
using System.Reflection;
using Newtonsoft.Json;

namespace ProjectXVendor.API.REST.Requests
{
    [Obfuscation(Exclude = true)]
    class ProjectXHistoryRequest
    {
        [JsonProperty("contractId")]
        public string ContractId
        {
            get;
            set;
        }

        [JsonProperty("live")]
        public bool Live
        {
            get;
            set;
        }

        /// <summary>
        /// The Kind of each DateTime decides whether the written date carries a Z or an offset, so
        /// callers should set it on purpose.
        /// </summary>
        [JsonProperty("startTime")]
        public DateTime StartTime
        {
            get;
            set;
        }

        [JsonProperty("endTime")]
        public DateTime EndTime
        {
            get;
            set;
        }

        [JsonProperty("unit")]
        public int Unit
        {
            get;
            set;
        }

        [JsonProperty("unitNumber")]
        public int UnitNumber
        {
            get;
            set;
        }

        /// <summary>
        /// An int has no unset state, so zero is sent as it is rather than being left out.
        /// </summary>
        [JsonProperty("limit")]
        public int Limit
        {
            get;
            set;
        }

        [JsonProperty("includePartialBar")]
        public bool IncludePartialBar
        {
            get;
            set;
        }
    }
}
