/*
 * Represents an order read from JSON: identifiers, contract, status, type, side, size, optional
 * prices and fill volume. The two timestamps arrive as DateTimeOffset values. CreationTime and
 * UpdateTime expose them as UTC DateTime values.
 */
using System;
using System.Reflection;

using Newtonsoft.Json;
using ProjectXVendor.API.REST.Requests;

namespace ProjectXVendor.API.REST.Models
{
    [Obfuscation(Exclude = true)]
    class ProjectXOrder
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
        /// These are public fields rather than properties, and Newtonsoft fills public fields as
        /// well, so the JSON keys still bind.
        /// </summary>
        [JsonProperty("creationTimestamp")]
        public DateTimeOffset creationTimestamp;

        [JsonProperty("updateTimestamp")]
        public DateTimeOffset updateTimestamp;

        [JsonProperty("status")]
        public ProjectXOrderStatus Status
        {
            get;
            set;
        }

        [JsonProperty("type")]
        public ProjectXOrderType OrderType
        {
            get;
            set;
        }

        /// <summary>
        /// Side is a raw integer code and is not mapped to any named value here.
        /// </summary>
        [JsonProperty("side")]
        public int Side
        {
            get;
            set;
        }

        [JsonProperty("size")]
        public int Size
        {
            get;
            set;
        }

        /// <summary>
        /// Nullable prices stay null when the JSON omits them or sends null, so callers can tell an
        /// absent price from a price of zero.
        /// </summary>
        [JsonProperty("limitPrice")]
        public double? LimitPrice
        {
            get;
            set;
        }

        [JsonProperty("stopPrice")]
        public double? StopPrice
        {
            get;
            set;
        }

        [JsonProperty("fillVolume")]
        public double? FillVolume
        {
            get;
            set;
        }

        /// <summary>
        /// Converts the stored offset time to UTC. If the JSON did not set the field, the result is
        /// the DateTimeOffset default, the minimum UTC value.
        /// </summary>
        public DateTime CreationTime
        {
            get { return this.creationTimestamp.UtcDateTime; }
        }

        public DateTime UpdateTime
        {
            get { return this.updateTimestamp.UtcDateTime; }
        }
    }
}
