/*
 * Represents an open position read from JSON: account, contract, position type, size, average
 * price and creation time. Time exposes the creation timestamp as a UTC DateTime.
 */
using System;
using System.Reflection;

using Newtonsoft.Json;

namespace ProjectXVendor.API.REST.Models
{
    [Obfuscation(Exclude = true)]
    class ProjectXPosition
    {
        [JsonProperty("id")]
        public long Id
        {
            get;
            set;
        }

        [JsonProperty("accountId")]
        public int AccountId
        {
            get;
            set;
        }

        [JsonProperty("contractId")]
        public string ContractId
        {
            get;
            set;
        }

        /// <summary>
        /// Unlike in the order model, this timestamp is a property. It binds through its attribute
        /// whatever its casing.
        /// </summary>
        [JsonProperty("creationTimestamp")]
        public DateTimeOffset creationTimestamp
        {
            get;
            set;
        }

        [JsonProperty("type")]
        public ProjectXPositionType PositionType
        {
            get;
            set;
        }

        /// <summary>
        /// Size here is a double, while order sizes are int.
        /// </summary>
        [JsonProperty("size")]
        public double Size
        {
            get;
            set;
        }

        [JsonProperty("averagePrice")]
        public double AveragePrice
        {
            get;
            set;
        }

        /// <summary>
        /// Gives DateTimeOffset.MinValue in UTC if the JSON carried no creation timestamp.
        /// </summary>
        public DateTime Time
        {
            get { return this.creationTimestamp.UtcDateTime; }
        }
    }
}
