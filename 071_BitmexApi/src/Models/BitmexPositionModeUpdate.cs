/*
 * Carries a position-mode update message for an account: its state, typ, suspension flag, mode and
 * timestamp, all with public setters.
 */
using Newtonsoft.Json;
using System;

namespace Bitmex.Api.Models
{
    public class BitmexPositionModeUpdate
    {
        [JsonProperty(PropertyName = "account")]
        public Int64 Account { get; set; }

        [JsonProperty(PropertyName = "state")]
        public String State { get; set; }

        [JsonProperty(PropertyName = "typ")]
        public String Typ { get; set; }

        /// <summary>
        /// Non-nullable, so a message without isSuspended reads as false.
        /// </summary>
        [JsonProperty(PropertyName = "isSuspended")]
        public Boolean IsSuspended { get; set; }

        [JsonProperty(PropertyName = "positionMode")]
        public String PositionMode { get; set; }

        [JsonProperty(PropertyName = "timestamp")]
        public DateTime Timestamp { get; set; }
    }
}
