/*
 * Holds an account id paired with its position mode string.
 */
using Newtonsoft.Json;
using System;

namespace Bitmex.Api.Models
{
    public class BitmexTradingSettings
    {
        [JsonProperty(PropertyName = "account")]
        public Int64 AccountId { get; set; }

        [JsonProperty(PropertyName = "positionMode")]
        public String PositionMode { get; set; }
    }
}
